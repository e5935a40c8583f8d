''' <summary>
''' Holds the name string for the Bestattung_BestMain region as a constant.
''' </summary>
Public Class Regions

    Public Const Bestattung_BestMain As String = "Bestattung_Main"

End Class
