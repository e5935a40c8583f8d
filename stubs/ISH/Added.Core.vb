' Stand-ins for host members that the framework core (001) calls and that the host stand-in does
' not hold yet: the folder shortcut of the document functions.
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

