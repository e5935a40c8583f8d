''' <summary>
''' Declares TestControl2, which has no members of its own here.
''' </summary>
Public Class TestControl2

End Class
