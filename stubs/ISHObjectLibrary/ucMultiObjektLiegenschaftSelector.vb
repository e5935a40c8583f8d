' Stand-in for the host's multiple location selector ISH.BLL.ucMultiObjektLiegenschaftSelector
' of ISHObjectLibrary: a list of the RKV ids of properties and buildings offered (IncludedRKVIDs)
' from which the user selects several (SelectedRKVIDs).
Namespace ISH.BLL

    Public Class ucMultiObjektLiegenschaftSelector
        Inherits UserControl

        Private ReadOnly lstRkvIds As New ListBox() With {.SelectionMode = SelectionMode.Multiple}

        Public Sub New()
            Content = lstRkvIds
        End Sub

        Public Property IncludedRKVIDs As List(Of String)
            Get
                Return CType(lstRkvIds.ItemsSource, List(Of String))
            End Get
            Set(value As List(Of String))
                lstRkvIds.ItemsSource = value
            End Set
        End Property

        Public ReadOnly Property SelectedRKVIDs As List(Of String)
            Get
                Return lstRkvIds.SelectedItems.Cast(Of String)().ToList()
            End Get
        End Property
    End Class

End Namespace
