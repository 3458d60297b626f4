' Holds one shared list of the error texts that spreadsheet formulas can show.
Imports Microsoft.Office.Interop

Public Class ExcelService

    Private Shared ReadOnly FormulaErrorTexts As String() = {
        "#DIV/0!", "#N/A", "#NAME?", "#NULL!", "#NUM!", "#REF!", "#VALUE!", "#SPILL!", "#CALC!", "#GETTING_DATA"
    }


End Class
