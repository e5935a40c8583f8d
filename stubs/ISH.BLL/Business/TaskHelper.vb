' Stand-in for the host's background task helper (ISH.BLL.TaskHelper): runs work with a cancellation token on the
' thread pool and hands the finished task to a completion function on the caller's synchronisation context.
Imports System.Threading

Namespace ISH.BLL

    Public Class TaskHelper(Of T)

        Private Sub New()
        End Sub

        Public ReadOnly Property TokenSource As New CancellationTokenSource
        Public Property Task As Task(Of T)

        Public Shared Function Create(work As Func(Of CancellationToken, T), completed As Func(Of Task(Of T), Object)) As TaskHelper(Of T)
            Dim helper As New TaskHelper(Of T)
            Dim scheduler = If(SynchronizationContext.Current Is Nothing, TaskScheduler.Default, TaskScheduler.FromCurrentSynchronizationContext)
            helper.Task = System.Threading.Tasks.Task.Run(Function() work(helper.TokenSource.Token), helper.TokenSource.Token)
            helper.Task.ContinueWith(Function(t) completed(t), scheduler)
            Return helper
        End Function

        Public Sub Cancel(Optional throwOnFirstException As Boolean = False)
            TokenSource.Cancel(throwOnFirstException)
        End Sub

    End Class

End Namespace
