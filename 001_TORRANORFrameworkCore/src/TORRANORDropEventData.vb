''' <summary>
''' Carries data with its type and an optional callback. HandleDropCallback matches the (sender,
''' EventArgs) handler shape: it stores both arguments on the instance, then passes the instance
''' itself to Callback. Callback must therefore be set before then, through the three-argument
''' constructor or the property.
''' </summary>
Public Class TORRANORDropEventData
    Property Data As Object
    Property DataType As Type
    Property Callback As Action(Of TORRANORDropEventData)
    Property DropTargets As New Dictionary(Of String, Object)
    Property DropTargetSender As Object
    Property DropTargetEventArgs As EventArgs
    Public Sub New(ByVal Data As Object, ByVal DataType As Type)
        Me.Data = Data
        Me.DataType = DataType
    End Sub
    Public Sub New(ByVal Data As Object, ByVal DataType As Type, ByVal Callback As Action(Of TORRANORDropEventData))
        Me.Data = Data
        Me.DataType = DataType
        Me.Callback = Callback
    End Sub
    Sub HandleDropCallback(ByVal sender As Object, ByVal e As EventArgs)
        Me.DropTargetSender = sender
        Me.DropTargetEventArgs = e
        Me.Callback.Invoke(Me)
    End Sub
End Class
