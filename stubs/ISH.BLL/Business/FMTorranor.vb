' Stand-in for the host's TORRANOR business layer (ISH.BLL.FMTorranor): the project schema and TORRANOR's settings table.
Imports System.Data.Common
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class FMTorranor

        ''' <summary>The SQL schema that holds TORRANOR's tables.</summary>
        Public Const Schema As String = "ISH_TORRANOR"

        ''' <summary>Puts the project schema where the SQL says "@schema.".</summary>
        Public Shared Function PrepareSql(sql As String) As String
            Return sql.Replace("@schema.", Schema & ".")
        End Function

        ''' <summary>TORRANOR's SETTINGS rows: a value by key and name, for an application space and a user.</summary>
        Public Class DataSettings

            ''' <summary>The space-wide value (no user), or the empty string.</summary>
            Public Shared Function SelectSetting(ds As ISHDataSource, key As String, name As String, appSpaceId As Guid) As String
                Return SelectSetting(ds, key, name, appSpaceId, 0)
            End Function

            ''' <summary>The value of that user (0: the space-wide one), or the empty string.</summary>
            Public Shared Function SelectSetting(ds As ISHDataSource, key As String, name As String, appSpaceId As Guid, userId As Integer) As String
                Dim sql = "SELECT [VALUE] FROM @schema.SETTINGS WHERE [KEY]=@key AND NAME=@name AND APPSPACE_UID=@appid AND " & If(userId > 0, "USER_ID=@userid", "USER_ID IS NULL")
                Dim value = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@key", key), ds.GetNewParameter("@name", name),
                                        ds.GetNewParameter("@appid", appSpaceId), ds.GetNewParameter("@userid", userId))
                Return If(value Is Nothing OrElse IsDBNull(value), String.Empty, value.ToString)
            End Function

        End Class

    End Class

End Namespace
