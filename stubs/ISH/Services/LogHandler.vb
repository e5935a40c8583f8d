' Stand-in for the host's logging (ISH.LogHandler): writes through log4net; the Show* calls also show the message
' in a message box when the host has a window to show it in (ShowMessages, set by the host), so a test never blocks.
Namespace ISH

    Public Class LogHandler

        ''' <summary>Set by a host with a window: Show* then shows its message as well as logging it.</summary>
        Public Shared Property ShowMessages As Boolean

        Public Shared Sub LogError(source As Type, message As String, Optional ex As Exception = Nothing)
            log4net.LogManager.GetLogger(source).Error(message, ex)
        End Sub

        Public Shared Sub LogWarn(source As Type, message As String, Optional ex As Exception = Nothing)
            log4net.LogManager.GetLogger(source).Warn(message, ex)
        End Sub

        Public Shared Sub LogInfo(source As Type, message As String)
            log4net.LogManager.GetLogger(source).Info(message)
        End Sub

        Public Shared Sub LogDebug(source As Type, message As String)
            log4net.LogManager.GetLogger(source).Debug(message)
        End Sub

        Public Shared Sub ShowError(source As Type, message As String, ex As Exception)
            ShowError(source, message, "Fehler", ex)
        End Sub

        Public Shared Sub ShowError(source As Type, message As String, Optional title As String = "Fehler", Optional ex As Exception = Nothing)
            LogError(source, message, ex)
            Show(message, title, System.Windows.Forms.MessageBoxIcon.Error)
        End Sub

        Public Shared Sub ShowWarn(source As Type, message As String, ex As Exception)
            ShowWarn(source, message, "Warnung", ex)
        End Sub

        Public Shared Sub ShowWarn(source As Type, message As String, Optional title As String = "Warnung", Optional ex As Exception = Nothing)
            LogWarn(source, message, ex)
            Show(message, title, System.Windows.Forms.MessageBoxIcon.Warning)
        End Sub

        Public Shared Sub ShowInfo(source As Type, message As String, Optional title As String = "Information")
            LogInfo(source, message)
            Show(message, title, System.Windows.Forms.MessageBoxIcon.Information)
        End Sub

        Private Shared Sub Show(message As String, title As String, icon As System.Windows.Forms.MessageBoxIcon)
            If ShowMessages Then System.Windows.Forms.MessageBox.Show(message, title, System.Windows.Forms.MessageBoxButtons.OK, icon)
        End Sub

    End Class

End Namespace
