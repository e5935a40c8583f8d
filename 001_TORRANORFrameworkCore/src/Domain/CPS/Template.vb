' Holds a template's visual type, numeric ID, name and category ID, all set through the
' constructor and still publicly settable afterwards.
Namespace Domain.CPS



    Public Class Template
        Public Property Type As VisualType
        Public Property ID As Integer
        Public Property Name As String
        Public Property CategoryID As Integer
        Sub New(ByVal Type As VisualType, ByVal ID As Integer, ByVal Name As String, ByVal CategoryID As Integer)
            Me.Type = Type
            Me.ID = ID
            Me.Name = Name
            Me.CategoryID = CategoryID
        End Sub
    End Class


End Namespace
