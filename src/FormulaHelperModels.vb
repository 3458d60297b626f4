' Defines the data objects that the add-in's panels bind to: skill entries, saved VBA snippets,
' and formula help entries with their parameters. VbaItem raises PropertyChanged on edits so a
' bound WPF list or editor refreshes when a title or code changes. FormulaInfo holds its
' parameters as FormulaParameter objects, and each parameter carries a WPF Visibility for its
' optional badge.
Imports System.ComponentModel
Imports System.Windows

Public Class SkillItem
    Property Id As String
    Property Name As String
    Property Description As String
    Property Content As String
    Property FilePath As String
    ''' <summary>
    ''' New skills start enabled unless a caller sets this to False.
    ''' </summary>
    Property IsEnabled As Boolean = True
End Class

Public Class VbaItem
    Implements INotifyPropertyChanged

    Private _title As String
    Private _code As String

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' VB's <> treats Nothing and "" as equal, so switching between them raises no event.
            ' The field is set before the event fires, so handlers read the new value.
            If _title <> value Then
                _title = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Title"))
            End If
        End Set
    End Property

    Public Property Code As String
        Get
            Return _code
        End Get
        Set(value As String)
            If _code <> value Then
                _code = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Code"))
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

Public Class FormulaInfo
    Public Property Name As String
    Public Property Category As String
    Public Property Description As String
    Public Property Syntax As String
    Public Property Parameters As List(Of FormulaParameter)
    Public Property Examples As List(Of String)
    Public Property Tips As String
    Public Property MinVersion As String

    Public ReadOnly Property HasParameters As Boolean
        Get
            ' False both when the list is Nothing and when it is empty, so bindings can use it
            ' without a null check.
            Return Parameters IsNot Nothing AndAlso Parameters.Count > 0
        End Get
    End Property
End Class

Public Class FormulaParameter
    Public Property Name As String
    Public Property Description As String
    ''' <summary>
    ''' Bracketed because Optional is a VB keyword.
    ''' </summary>
    Public Property [Optional] As Boolean
    Public Property Placeholder As String
    Public Property OptionalBadgeVis As Visibility
End Class
