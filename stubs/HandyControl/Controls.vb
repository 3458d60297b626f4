' Stand-in for the HandyControl WPF library, which is not served here: only the types and attached
' properties that the add-in's code and XAML use, on plain WPF controls.
Imports System.Windows

<Assembly: System.Windows.Markup.XmlnsDefinition("https://handyorg.github.io/handycontrol", "HandyControl.Controls")>

Namespace HandyControl.Controls
    Public Class Window
        Inherits System.Windows.Window
        ''' <summary>Whether the title bar shows the window's icon.</summary>
        Public Property ShowIcon As Boolean = True
    End Class

    Public Class TextBox
        Inherits System.Windows.Controls.TextBox
    End Class

    Public Class ComboBox
        Inherits System.Windows.Controls.ComboBox
    End Class

    Public Class SimpleStackPanel
        Inherits System.Windows.Controls.StackPanel
    End Class

    Public Class LoadingLine
        Inherits System.Windows.Controls.ProgressBar
        Public Sub New()
            IsIndeterminate = True
        End Sub
    End Class

    ''' <summary>A labelled row: Label stands before the content.</summary>
    Public Class FormItem
        Inherits System.Windows.Controls.HeaderedContentControl
        Public Property Label As Object
            Get
                Return Header
            End Get
            Set(value As Object)
                Header = value
            End Set
        End Property
    End Class

    ''' <summary>A password field whose Password can be read and written like WPF's own.</summary>
    Public Class PasswordBox
        Inherits System.Windows.Controls.ContentControl
        Private ReadOnly _box As New System.Windows.Controls.PasswordBox()
        Public Sub New()
            Content = _box
        End Sub
        Public Property Password As String
            Get
                Return _box.Password
            End Get
            Set(value As String)
                _box.Password = If(value, "")
            End Set
        End Property
    End Class

    Public NotInheritable Class InfoElement
        Public Shared ReadOnly PlaceholderProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Placeholder", GetType(String), GetType(InfoElement), New PropertyMetadata(Nothing))
        Public Shared Sub SetPlaceholder(element As DependencyObject, value As String)
            element.SetValue(PlaceholderProperty, value)
        End Sub
        Public Shared Function GetPlaceholder(element As DependencyObject) As String
            Return CStr(element.GetValue(PlaceholderProperty))
        End Function
    End Class
End Namespace
