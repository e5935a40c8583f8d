' Declares TestControl, which imports ISH2DEngine and has no members of its own here.
Imports ISH2DEngine

Public Class TestControl

End Class
