''' <summary>
''' Holds the outcome of an assignment check; both flags start False until the check sets them.
''' </summary>
Public Class ValidateAssignResult

    Public Sub New()
        Positiv = False
        MaxAssignCountExceeded = False
    End Sub

    Public Property Msg As String

    Public Property Positiv As Boolean

    Public Property MaxAssignCountExceeded As Boolean

    Public Property MaxAssign As Integer

End Class
