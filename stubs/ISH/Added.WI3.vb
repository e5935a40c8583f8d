' Stand-in for the host's progress window (ISH.WProgress): WI's maintenance list shows it while it
' exports to Excel and closes it when the export is done.
Namespace ISH

    Public Class WProgress
        Inherits System.Windows.Window

        Public Shared Function ShowProgress(title As String) As WProgress
            Dim progress As New WProgress With {.Title = title, .Width = 320, .Height = 80,
                .WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen}
            progress.Show()
            Return progress
        End Function
    End Class
End Namespace
