' Stand-in for Xceed's WPF toolkit: its message box, handed on to WPF's own.
Namespace Xceed.Wpf.Toolkit

    Public NotInheritable Class MessageBox

        Private Sub New()
        End Sub

        Public Shared Function Show(ByVal messageText As String, ByVal caption As String, ByVal button As MessageBoxButton, ByVal icon As MessageBoxImage) As MessageBoxResult
            Return System.Windows.MessageBox.Show(messageText, caption, button, icon)
        End Function

    End Class

End Namespace
