' Shows and edits the attributes of an item as a two-column NAME/VALUE table. When the object tree
' selects an element of the item type, the stored attribute string is fetched, parsed by
' AttributesToTable and exposed as Attributes. Edits to that table raise RowChanged, which
' re-evaluates whether the save command is enabled. Saving turns the table back into a string with
' AttributesFromTable, writes it and reloads, so change tracking starts fresh.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.RKVI
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Public Class RKVIItemViewModel
    Inherits ViewModelBase

    Private m_Attributes As DataView
    Public Property Attributes As DataView
        Get
            Return m_Attributes
        End Get
        Set(value As DataView)
            ' The RowChanged handler moves from the old table to the new one, so only the
            ' displayed table drives the save command's enabled state.
            Dim lastAttributes As DataView = m_Attributes
            m_Attributes = value
            If Not lastAttributes Is Nothing Then
                RemoveHandler lastAttributes.Table.RowChanged, AddressOf OnAttributesRowChanged
            End If
            If Not m_Attributes Is Nothing Then
                AddHandler m_Attributes.Table.RowChanged, AddressOf OnAttributesRowChanged
            End If
            ' Re-evaluated here because a freshly loaded table has no pending changes, which
            ' disables saving.
            RaiseCanExecuteChanged()
            OnPropertyChanged("Attributes")
        End Set
    End Property

    Public Sub New(eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator,
                   appSpace As ApplicationSpace,
                   container As Unity.IUnityContainer,
                   ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        RegisterCommand(Of String)("CommandSaveAttributes", AddressOf OnSaveAttributes, AddressOf OnCanSaveAttributes)
    End Sub
    Private Sub LoadAttributes()
        Try
            Dim tAttributes As String = DBLayerRKVI.GetAttributes(m_ds, m_SelectedElement.GUID)
            ' Replacing the view with a newly parsed table discards unsaved edits and resets
            ' change tracking.
            Attributes = AttributesToTable(tAttributes).DefaultView
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMerkmalViewModel), "Fehler beim Laden der Attribute!", ex)
        End Try
    End Sub
    Protected Overrides Sub OnObjectTreeSelectionChanged(e As MultiEntryCommandParameter)
        MyBase.OnObjectTreeSelectionChanged(e)
        ' Only item-type selections reload; any other selection leaves the previous table in
        ' place.
        If (m_SelectedElement.TypeId = FixedGUIDs.RKVI_TypeID_Item) Then
            LoadAttributes()
        End If
    End Sub
    Public Shared Function AttributesToTable(attributes As String) As DataTable
        Dim dt = New DataTable()
        dt.Columns.Add("NAME", GetType(String))
        dt.Columns.Add("VALUE", GetType(String))
        If Not attributes = String.Empty Then
            Dim tProps As Dictionary(Of String, String) = New Dictionary(Of String, String)
            ' The separator is the literal two-character text backslash-n, because VB string
            ' literals have no escapes; AttributesFromTable writes the same sequence. Example:
            ' "\nA:1\nB:x:y\nA:2\nC" yields rows A=1 and B=x:y, the second A is ignored and C is
            ' dropped.
            For Each eintrag In attributes.Split(New String() {"\n"}, StringSplitOptions.RemoveEmptyEntries)
                ' Entries without a colon are dropped. Everything after the first colon
                ' becomes the value.
                If eintrag.Contains(":") Then
                    Dim tEintrag() As String = eintrag.Split(New Char() {":"c}, 2)
                    ' Duplicate names keep the first value seen.
                    If Not tProps.ContainsKey(tEintrag(0)) Then
                        tProps.Add(tEintrag(0), tEintrag(1))
                        Dim tNewRow = dt.NewRow
                        tNewRow.Item("NAME") = tEintrag(0)
                        tNewRow.Item("VALUE") = tEintrag(1)
                        dt.Rows.Add(tNewRow)
                    End If
                End If
            Next
            ' Marks every parsed row as unchanged, so GetChanges finds nothing and saving stays
            ' disabled until the user edits.
            dt.AcceptChanges()
        End If
        Return dt
    End Function
    Public Shared Function AttributesFromTable(dt As DataTable) As String
        Dim tBuilder As Text.StringBuilder = New Text.StringBuilder()
        ' A null table makes the comparison yield Nothing, which the If treats as false.
        If dt?.Rows.Count > 0 Then
            For Each row In dt.Rows
                ' Deleted rows are skipped because reading their values would throw.
                If DirectCast(row, DataRow).RowState <> DataRowState.Deleted Then
                    tBuilder.Append("\n" & row("NAME").ToString & ":" & row("VALUE").ToString)
                End If
            Next
        End If
        ' The trailing separator is always written, so rows A=1 and B=2 give "\nA:1\nB:2\n" and an
        ' empty table gives just "\n".
        tBuilder.Append("\n")
        Return tBuilder.ToString
    End Function

    Private Sub OnAttributesRowChanged(sender As Object, e As DataRowChangeEventArgs)
        RaiseCanExecuteChanged()
    End Sub

#Region "Commands"
    Private Sub OnSaveAttributes(param As String)
        Try
            Dim tAttributes As String = AttributesFromTable(Attributes.Table)
            DBLayerRKVI.UpdateAttributes(m_ds, m_SelectedElement.GUID, tAttributes)
            ' Reloading re-parses what was stored and resets the table to unchanged, which
            ' disables the save command again.
            LoadAttributes()
            MsgBox("Attribute gespeichert!")
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Speichern der Attribute!", ex)
        End Try
    End Sub
    Private Function OnCanSaveAttributes(param As String) As Boolean
        ' GetChanges returns Nothing when no row was added, modified or deleted; the
        ' null-conditional chain then falls back to 0.
        Return If(Attributes?.Table.GetChanges?.Rows.Count, 0) > 0
    End Function
#End Region
End Class
