' Stand-ins for host members that the framework core (001) calls and that the host stand-in does
' not hold yet: the folder shortcut of the document functions, and the T-SQL idioms of the
' core's security and app-space queries that the data source stand-in hands to SQLite translated.
Namespace ISH

    ''' <summary>A folder reference to be filed as a document: the folder chosen and the shortcut written for it.</summary>
    Public Class ExtendedFileCopy

        ''' <summary>The chosen destination folder.</summary>
        Public Property ZielOrdner As String

        ''' <summary>
        ''' Writes the shortcut "name.lnk" into folder, pointing at target; the host writes a shell link,
        ''' this stand-in a file that names the target and the working directory. False when it can't be written.
        ''' </summary>
        Public Shared Function CreateShortcut(target As String, workingDirectory As String, name As String, folder As String) As Boolean
            Try
                IO.File.WriteAllLines(IO.Path.Combine(folder, name & ".lnk"), {target, workingDirectory})
                Return True
            Catch ex As IO.IOException
                Return False
            Catch ex As UnauthorizedAccessException
                Return False
            End Try
        End Function
    End Class

End Namespace


Namespace ISH.XMLStructure

    Partial Public Class ISHDataSource

        ''' <summary>
        ''' The T-SQL idioms of the core's queries that SQLite reads otherwise: convert(uniqueidentifier, x)
        ''' compares as the lower-case text that Guids are stored as, LEFT(a, n) (a keyword in SQLite) is
        ''' the data source's LEFT_STRING, and ISNULL(a, b) is IFNULL(a, b).
        ''' </summary>
        Private Shared Function ToSqliteDialect(sql As String) As String
            sql = DatabaseObjects.RewriteCalls(sql)
            sql = Text.RegularExpressions.Regex.Replace(sql, "convert\s*\(\s*uniqueidentifier\s*,", "lower(", Text.RegularExpressions.RegexOptions.IgnoreCase)
            sql = Text.RegularExpressions.Regex.Replace(sql, "\bLEFT\s*\(", "LEFT_STRING(", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return Text.RegularExpressions.Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", Text.RegularExpressions.RegexOptions.IgnoreCase)
        End Function

    End Class

End Namespace
