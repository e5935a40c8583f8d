' Stand-in for the host's topic-report layouts (ISH.BLL.FMThemenbericht) that the framework core's
' object list (001 ObjectList) loads and saves: one row per saved layout in dbo.T_THEMENBERICHT_SCHEMA,
' for the users named in USERS (";42;") within one module and app space; user 0 stands for everyone.
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class FMThemenbericht

        ''' <summary>The user's last saved layout of the module and app space (its Data column), or Nothing.</summary>
        Public Shared Function LoadLastSchema(ds As ISHDataSource, userId As Integer, modul As String, appSpaceId As Guid) As DataRow
            Dim rows = ds.RunQuery("SELECT * FROM dbo.T_THEMENBERICHT_SCHEMA WHERE USERS LIKE @users AND MODUL = @modul AND APPSPACE_UID = @appspace ORDER BY ID DESC",
                                   ds.GetNewParameter("@users", "%;" & userId & ";%"), ds.GetNewParameter("@modul", modul), ds.GetNewParameter("@appspace", appSpaceId)).Rows
            Return If(rows.Count = 0, Nothing, rows(0))
        End Function

        ''' <summary>Stores a layout for the users given as ";a;b;".</summary>
        Public Shared Sub SaveSchema(ds As ISHDataSource, name As String, data As String, users As String, modul As String, appSpaceId As Guid)
            ds.ExcecuteNonQuery("INSERT INTO dbo.T_THEMENBERICHT_SCHEMA (NAME, DATA, USERS, MODUL, APPSPACE_UID) VALUES (@name, @data, @users, @modul, @appspace)",
                                ds.GetNewParameter("@name", name), ds.GetNewParameter("@data", data), ds.GetNewParameter("@users", users),
                                ds.GetNewParameter("@modul", modul), ds.GetNewParameter("@appspace", appSpaceId))
        End Sub

    End Class

End Namespace
