''' <summary>
''' Holds a shared lock object and a shared flag that starts False.
''' </summary>
Friend NotInheritable Class NetSecurity
    Private Shared ReadOnly _lock As New Object()
    Private Shared _done As Boolean = False

End Class
