' Stand-in for the host's process-management client (ISH.PM.Runtime.ClientInterface.PMClient): events for the host's
' workflow engine. The engine itself is not rebuilt; events are rows of the host table T_PM_EVROOT
' (StatusNum 10 open, 90 aborted), where the engine would pick them up.
Imports ISH.XMLStructure

Namespace ISH.PM.Runtime.ClientInterface

    Public Class PMClient

        Public Const StatusOpen As Integer = 10
        Public Const StatusAborted As Integer = 90

        Public Shared Sub CreateEvent(ds As ISHDataSource, bereich As String, subBereich As String, key As String, data As Object, userId As Integer)
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EVROOT (Bereich, SubBereich, EventKey, StatusNum, DATA, CRUID, CRDAT) VALUES (@bereich, @sub, @key, @status, @data, @user, @now)",
                                ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich), ds.GetNewParameter("@key", key),
                                ds.GetNewParameter("@status", StatusOpen), ds.GetNewParameter("@data", data?.ToString), ds.GetNewParameter("@user", userId), ds.GetNewParameter("@now", Date.Now))
        End Sub

        ''' <summary>Aborts the open events of that key, then creates a new one.</summary>
        Public Shared Sub CreateEventAbortExsisting(ds As ISHDataSource, bereich As String, subBereich As String, key As String, Optional data As Object = Nothing, Optional userId As Integer = 0)
            AbortEvent(ds, bereich, subBereich, key)
            CreateEvent(ds, bereich, subBereich, key, data, userId)
        End Sub

        Public Shared Sub AbortEvent(ds As ISHDataSource, bereich As String, subBereich As String, key As String)
            ds.ExcecuteNonQuery("UPDATE T_PM_EVROOT SET StatusNum=@aborted WHERE Bereich=@bereich AND SubBereich=@sub AND EventKey=@key AND StatusNum=@open",
                                ds.GetNewParameter("@aborted", StatusAborted), ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich),
                                ds.GetNewParameter("@key", key), ds.GetNewParameter("@open", StatusOpen))
        End Sub

        ''' <summary>The id of the open event of that key, or the empty string.</summary>
        Public Shared Function GetEventId(ds As ISHDataSource, bereich As String, subBereich As String, key As String) As String
            Dim id = ds.GetValue("SELECT ID FROM T_PM_EVROOT WHERE Bereich=@bereich AND SubBereich=@sub AND EventKey=@key AND StatusNum=@open",
                                 ds.GetNewParameter("@bereich", bereich), ds.GetNewParameter("@sub", subBereich), ds.GetNewParameter("@key", key), ds.GetNewParameter("@open", StatusOpen))
            Return If(id Is Nothing, String.Empty, id.ToString)
        End Function

    End Class

End Namespace
