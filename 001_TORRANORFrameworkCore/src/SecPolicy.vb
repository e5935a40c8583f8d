''' <summary>
''' Declares a type with no members or behavior of its own.
''' </summary>
Public Class SecPolicy

End Class
