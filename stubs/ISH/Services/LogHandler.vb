' Stand-in for the host's logging (ISH.LogHandler): writes through log4net; the Show* calls also show the message
' in a message box when the host has a window to show it in (ShowMessages, set by the host), so a test never blocks.
Namespace ISH

    Public Class LogHandler

        ''' <summary>Set by a host with a window: Show* then shows its message as well as logging it.</summary>
        Public Shared Property ShowMessages As Boolean

        Private Shared ReadOnly m_PerfCounters As New Dictionary(Of String, Stopwatch)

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

        ''' <summary>Logs a step of a timed run with the time since the counter's first step.</summary>
        Public Shared Sub LogPerfInfo(source As Type, counterName As String, message As String)
            Dim watch As Stopwatch = Nothing
            SyncLock m_PerfCounters
                If Not m_PerfCounters.TryGetValue(counterName, watch) Then
                    watch = Stopwatch.StartNew
                    m_PerfCounters.Add(counterName, watch)
                End If
            End SyncLock
            LogInfo(source, String.Format("{0}: {1} ({2} ms)", counterName, message, watch.ElapsedMilliseconds))
        End Sub

        Public Shared Sub DestroyPerfCounter(counterName As String)
            SyncLock m_PerfCounters
                m_PerfCounters.Remove(counterName)
            End SyncLock
        End Sub

        ''' <param name="detail">The exception, or the message box's title.</param>
        Public Shared Sub ShowError(source As Type, message As String, Optional detail As Object = Nothing)
            ShowError(source, message, If(TryCast(detail, String), "Fehler"), TryCast(detail, Exception))
        End Sub

        Public Shared Sub ShowError(source As Type, message As String, title As String, ex As Exception)
            LogError(source, message, ex)
            Show(message, title, System.Windows.Forms.MessageBoxIcon.Error)
        End Sub

        ''' <param name="detail">The exception, or the message box's title.</param>
        Public Shared Sub ShowWarn(source As Type, message As String, Optional detail As Object = Nothing)
            ShowWarn(source, message, If(TryCast(detail, String), "Warnung"), TryCast(detail, Exception))
        End Sub

        Public Shared Sub ShowWarn(source As Type, message As String, title As String, ex As Exception)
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
