' Stand-in for ADECommon: the data interface of the automatic data collection, whose nodes are
' measuring points assigned to elements (by HID) and carrying a current value. The collection
' system itself can't be had here: its nodes are held in memory, in DataInterface.Nodes.
Namespace ADECommon

    ''' <summary>
    ''' A measuring point of a data source.
    ''' </summary>
    Public Class Node
        Public Property SourceId As Integer
        Public Property NodeId As Integer
        Public Property Name As String
        Public Property DisplayName As String
        ''' <summary>The HID of the element the node is assigned to.</summary>
        Public Property Hid As String
        Public Property Value As Double
    End Class

    Public NotInheritable Class DataInterface

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Nodes As New List(Of Node)

        ''' <summary>
        ''' The nodes assigned to an element, one row each: SourceId, NodeId, and the node's display
        ''' name as ASSIGN_TYPE.
        ''' </summary>
        Public Shared Function GetAssignedNodes(ByVal hid As String) As DataTable
            Dim dt As New DataTable("AssignedNodes")
            dt.Columns.Add("SourceId", GetType(Integer))
            dt.Columns.Add("NodeId", GetType(Integer))
            dt.Columns.Add("ASSIGN_TYPE", GetType(String))
            For Each n In Nodes.Where(Function(node) node.Hid = hid)
                dt.Rows.Add(n.SourceId, n.NodeId, n.DisplayName)
            Next
            Return dt
        End Function

        Public Shared Function GetNodeInfo(ByVal sourceId As Integer, ByVal nodeId As Integer) As Node
            Return Nodes.FirstOrDefault(Function(n) n.SourceId = sourceId AndAlso n.NodeId = nodeId)
        End Function

        Public Shared Function GetNodeValue(ByVal sourceId As Integer, ByVal nodeId As Integer) As Double
            Return GetNodeInfo(sourceId, nodeId).Value
        End Function

    End Class

End Namespace
