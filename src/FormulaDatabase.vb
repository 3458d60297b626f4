' Exposes the formula help list, building it through InitFormulas on the first read and reusing
' that list afterwards.
Partial Public Module FormulaDatabase
    ' ===== 公式数据库 =====
    Private _formulas As List(Of FormulaInfo)

    Public ReadOnly Property Formulas As List(Of FormulaInfo)
        Get
            If _formulas Is Nothing Then _formulas = InitFormulas()
            Return _formulas
        End Get
    End Property

End Module
