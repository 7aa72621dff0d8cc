' Stand-in for the WPF-UI library, which NuGet here does not serve: a plain version of only
' the members that the updater's XAML and Generic.vb use, built on WPF's own controls.
Imports System.Windows
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.lepo.co/wpfui/2022/xaml", "Wpf.Ui")>
<Assembly: XmlnsDefinition("http://schemas.lepo.co/wpfui/2022/xaml", "Wpf.Ui.Controls")>

' Application.xaml merges these into its resources; the stand-in's controls need no resources.
Public Class ThemesDictionary
    Inherits ResourceDictionary

    Public Property Theme As String
End Class

Public Class ControlsDictionary
    Inherits ResourceDictionary
End Class

Namespace Controls

    Public Enum ControlAppearance
        Primary
    End Enum

    Public Class Button
        Inherits System.Windows.Controls.Button
    End Class

    Public Class MessageBox
        Inherits Window

        Public Property CloseButtonAppearance As ControlAppearance

        Public Sub New()
            SizeToContent = SizeToContent.WidthAndHeight
            WindowStartupLocation = WindowStartupLocation.CenterScreen
        End Sub

        ' Modal: returns only once the box is closed, as the updater's wait loop expects.
        Public Function ShowDialogAsync() As Task(Of Boolean?)
            Return Task.FromResult(ShowDialog())
        End Function
    End Class

End Namespace
