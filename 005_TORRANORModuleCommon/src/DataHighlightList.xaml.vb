''' <summary>
''' Code-behind class that declares no members of its own.
''' </summary>
Public Class DataHighlightList

End Class
