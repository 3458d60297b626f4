' Stand-in for the Excel primary interop assembly (Microsoft.Office.Interop.Excel): Office is not
' to be had here. Only the members the add-in uses, doing the small real work it calls.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel
    ''' <summary>The running Excel: one workbook with one sheet, and an active cell on it.</summary>
    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property ActiveWorkbook As New Workbook()

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return ActiveWorkbook.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return ActiveSheet.ActiveCell
            End Get
        End Property
    End Class

    Public Class Workbook
        Public ReadOnly Property ActiveSheet As New Worksheet()
    End Class

    Public Class Worksheet
        Public Property ActiveCell As New Range(1, 1)
        Public ReadOnly Property Pictures As New Pictures()
    End Class

    ''' <summary>A cell; its position follows Excel's default sizes (64 x 20 points).</summary>
    Public Class Range
        Public Sub New(row As Integer, column As Integer)
            Me.Row = row
            Me.Column = column
        End Sub
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Public Property Value As Object
        Public ReadOnly Property Left As Double
            Get
                Return (Column - 1) * 64.0
            End Get
        End Property
        Public ReadOnly Property Top As Double
            Get
                Return (Row - 1) * 20.0
            End Get
        End Property
    End Class

    Public Class Pictures
        Inherits List(Of Picture)
        ''' <summary>Adds a picture whose size starts at the image file's own pixel size.</summary>
        Public Function Insert(filename As String) As Picture
            Dim pic As New Picture()
            Using img = System.Drawing.Image.FromFile(filename)
                pic.Width = img.Width
                pic.Height = img.Height
            End Using
            Add(pic)
            Return pic
        End Function
    End Class

    Public Class Picture
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
    End Class

    Public Class Shape
    End Class

    Public Enum XlChartType
        xlColumnClustered = 51
    End Enum
End Namespace
