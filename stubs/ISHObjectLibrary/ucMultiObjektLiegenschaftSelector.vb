' Stand-in for the host's multiple location selector ISH.BLL.ucMultiObjektLiegenschaftSelector
' of ISHObjectLibrary: a field for RKV ids of properties and buildings, separated by ";".
Namespace ISH.BLL

    Public Class ucMultiObjektLiegenschaftSelector
        Inherits UserControl

        Private ReadOnly txtRkvIds As New TextBox()

        Public Sub New()
            Content = txtRkvIds
        End Sub

        Public ReadOnly Property SelectedRKVIDs As List(Of String)
            Get
                Return txtRkvIds.Text.Split(";"c).Select(Function(id) id.Trim()).Where(Function(id) id <> String.Empty).ToList()
            End Get
        End Property
    End Class

End Namespace
