''' <summary>
''' Plain data record pairing a word and its id with a category and a file.
''' </summary>
Public Class DocumentWord

    Public Property CategoryId As Integer
    Public Property Category As String
    Public Property WordId As Integer
    Public Property Word As String
    Public Property File As String
End Class
