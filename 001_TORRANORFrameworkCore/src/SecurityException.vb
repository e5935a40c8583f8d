''' <summary>
''' Two exception types that only pass their message on to the base Exception.
''' </summary>
Public Class ElementExistsException
    Inherits Exception
    Public Sub New(ByVal Msg As String)
        MyBase.New(Msg)
    End Sub
End Class

Public Class SecurityHidNotAssignedException
    Inherits Exception
    Public Sub New(ByVal Msg As String)
        MyBase.New(Msg)
    End Sub
End Class
