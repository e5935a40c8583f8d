' Stand-in for the host's maintenance-instance record (ISH.BLL.WIMaintain): the data a maintenance event carries
' to the host's process management.
Namespace ISH.BLL

    Public Class WIMaintain

        Public Sub New()
        End Sub

        Public Sub New(id As Integer, assignUid As Object, isGrouped As Boolean, hid As String, treeScope As Object, dateStart As Object, dateLast As Object,
                       dateMaintain As Object, dateRemind As Object, state As Object, remindPNR As String, remindMail As String, comment As String)
            Me.ID = id
            Me.AssignUid = assignUid
            Me.IsGrouped = isGrouped
            Me.HID = hid
            Me.TreeScope = treeScope
            Me.DateStart = dateStart
            Me.DateLast = dateLast
            Me.DateMaintain = dateMaintain
            Me.DateRemind = dateRemind
            Me.State = state
            Me.RemindPNR = remindPNR
            Me.RemindMail = remindMail
            Me.Comment = comment
        End Sub

        Public Property ID As Integer
        Public Property AssignUid As Object
        Public Property IsGrouped As Boolean
        Public Property HID As String
        Public Property TreeScope As Object
        Public Property DateStart As Object
        Public Property DateLast As Object
        Public Property DateMaintain As Object
        Public Property DateRemind As Object
        Public Property State As Object
        Public Property RemindPNR As String
        Public Property RemindMail As String
        Public Property Comment As String
        Public Property CRType As String
        Public Property CRTypeId As Object
        Public Property ElementName As String
        Public Property FullElementName As String
        Public Property DefinitionName As Object
        Public Property DefinitionTypeName As Object
        Public Property Intervall As Object
        Public Property IntervallName As Object
        Public Property IntervallTyp As Object

        ''' <summary>The event's text for the host's process management.</summary>
        Public Overrides Function ToString() As String
            Return String.Join(";", ID, HID, DefinitionName, DateMaintain, State)
        End Function

    End Class

End Namespace
