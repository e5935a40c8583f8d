' Backs an editor for maintenance definitions that works in one of two modes: a definition view,
' where the definition grid is edited and the types assigned to the selected definition are
' listed, and a type view, where the definitions assigned to the selected type are listed. The
' constructor loads the tables through DBLayerWI and then builds the commands. Every edit to the
' definitions table goes through OnDefRowChanged, which checks the name and re-queries the save,
' reject and close commands. Saving writes the added and modified rows to the database one by one,
' then reloads the table. Switching views and opening assignment dialogs are refused while unsaved
' changes exist, which is detected through the reject command's CanExecute.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events

Public Class MTDefinitionsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Holds the assignment list for the current mode; the selection setters replace it and a view
    ''' switch sets it to Nothing.
    ''' </summary>
    Private m_Assigns As DataView
    Private m_MTDefs As DataView
    Private m_MTTypes As DataView
    Private m_MTGrundlagen As DataView
    Private m_IntervallTypes As DataView
    Private m_ObjectTypes As DataView

    ''' <summary>
    ''' Typed as Object, so the setter, OnCanDeleteMTDef and OnCanAssign test for a DataRowView
    ''' before they index its columns.
    ''' </summary>
    Private m_SelectedDefinition As Object
    ''' <summary>
    ''' Multi-selection from the grid; only the join command's CanExecute reads it.
    ''' </summary>
    Private m_SelectedDefinitions As System.Collections.IList
    Private m_SelectedType As DataRowView

    ''' <summary>
    ''' DefView and TypeView start opposite and OnChangeView always flips both together, so exactly
    ''' one of them is True.
    ''' </summary>
    Private m_DefView As Boolean = True
    Private m_TypeView As Boolean = False

    Private m_CommandSaveMTDef As DelegateCommand(Of String)
    Private m_CommandRejectChanges As DelegateCommand(Of String)
    Private m_CommandDeleteMTDef As DelegateCommand(Of String)
    Private m_CommandTypeView As DelegateCommand(Of String)
    Private m_CommandDefView As DelegateCommand(Of String)
    Private m_CommandAssign As DelegateCommand(Of String)
    Private m_CommandClose As DelegateCommand(Of String)
    Private m_CommandJoinDefinitions As DelegateCommand(Of String)
    Private m_CommandAssignContexts As DelegateCommand(Of Integer)

    Public ReadOnly Property DefView As Boolean
        Get
            Return Me.m_DefView
        End Get
    End Property

    Public ReadOnly Property TypeView As Boolean
        Get
            Return Me.m_TypeView
        End Get
    End Property

    Public Property MTDefs As DataView
        Get
            Return m_MTDefs
        End Get
        Set(value As DataView)
            m_MTDefs = value
            OnPropertyChanged("MTDefs")
        End Set
    End Property

    Public Property MTTypes As DataView
        Get
            Return m_MTTypes
        End Get
        Set(value As DataView)
            m_MTTypes = value
            OnPropertyChanged("MTTypes")
        End Set
    End Property

    Public Property MTGrundlagen As DataView
        Get
            Return m_MTGrundlagen
        End Get
        Set(value As DataView)
            m_MTGrundlagen = value
            OnPropertyChanged("MTGrundlagen")
        End Set
    End Property

    Public Property IntervallTypes As DataView
        Get
            Return m_IntervallTypes
        End Get
        Set(value As DataView)
            m_IntervallTypes = value
            OnPropertyChanged("IntervallTypes")
        End Set
    End Property

    Public Property ObjectTypes As DataView
        Get
            Return m_ObjectTypes
        End Get
        Set(value As DataView)
            m_ObjectTypes = value
            OnPropertyChanged("ObjectTypes")
        End Set
    End Property

    Public Property Assigns As DataView
        Get
            Return m_Assigns
        End Get
        Set(value As DataView)
            m_Assigns = value
            OnPropertyChanged("Assigns")
        End Set
    End Property

    Public Property SelectedDefinition As Object
        Get
            Return Me.m_SelectedDefinition
        End Get
        Set(value As Object)
            Me.m_SelectedDefinition = value

            ' Assignments are reloaded only in the definition view; in the type view the list
            ' belongs to SelectedType and is left alone. A row whose DEF_UID is DBNull clears the
            ' list.
            If Me.DefView Then
                If TypeOf (Me.m_SelectedDefinition) Is DataRowView AndAlso Me.m_SelectedDefinition("DEF_UID") IsNot DBNull.Value Then
                    Me.Assigns = DBLayerWI.SelectDefinitionAssignedTypes(Me.m_ds, Me.m_SelectedDefinition("DEF_UID")).DefaultView
                Else
                    Me.Assigns = Nothing
                End If
            End If
            ' Whether delete and assign are available depends on the selection, so both commands
            ' are re-queried on every change.
            Me.m_CommandDeleteMTDef.RaiseCanExecuteChanged()
            Me.m_CommandAssign.RaiseCanExecuteChanged()
            Me.OnPropertyChanged("SelectedDefinition")
        End Set
    End Property

    Public Property SelectedDefinitions As System.Collections.IList
        Get
            Return Me.m_SelectedDefinitions
        End Get
        Set(value As System.Collections.IList)
            Me.m_SelectedDefinitions = value
            ' The join command needs more than one selected row, so it is re-queried whenever the
            ' list is replaced.
            Me.m_CommandJoinDefinitions.RaiseCanExecuteChanged()
            Me.OnPropertyChanged("SelectedDefinitions")
        End Set
    End Property

    Public Property SelectedType As DataRowView
        Get
            Return Me.m_SelectedType
        End Get
        Set(value As DataRowView)
            Me.m_SelectedType = value

            ' Same role as the SelectedDefinition setter, but for the type view; clearing the
            ' selection also clears the list.
            If Me.TypeView Then
                If Me.m_SelectedType IsNot Nothing Then
                    Dim D As DataTable = DBLayerWI.SelectTypeAssignedDefinitions(Me.m_ds, Me.m_SelectedType("TYPE_UID"))
                    If D IsNot Nothing Then
                        ' The Intervall column is removed from the fetched table before it is
                        ' shown. AcceptChanges then marks all of its rows as unchanged.
                        If D.Columns.Contains("Intervall") Then
                            D.Columns.Remove("Intervall")
                            D.AcceptChanges()
                        End If
                    End If
                    Me.Assigns = If(D IsNot Nothing, D.DefaultView, Nothing)
                Else
                    Me.Assigns = Nothing
                End If
            End If
            Me.m_CommandAssign.RaiseCanExecuteChanged()
            Me.OnPropertyChanged("SelectedType")
        End Set
    End Property


    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As Unity.IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' Commands are created last, and OnDefRowChanged and the selection setters call them, so
        ' row edits and selections are expected only after construction.
        LoadDefinitions()
        LoadObjectTypes()
        LoadIntervallTypes()
        InitCommands()
    End Sub

    Private Sub LoadDefinitions()
        ' Called again after save and reject, so each call fetches a new table and attaches
        ' OnDefRowChanged to that new table.
        MTDefs = DBLayerWI.SelectAllMaintainDefinitions(m_ds, False, True, m_AppSpace.Id).DefaultView
        ' Rows added through the grid get DEF_TYPE_ID 1 unless it is set otherwise.
        MTDefs.Table.Columns("DEF_TYPE_ID").DefaultValue = 1
        MTTypes = DBLayerWI.SelectMaintainTypes(m_ds, m_AppSpace).DefaultView
        MTGrundlagen = DBLayerWI.SelectMaintainGrundlagen(m_ds).DefaultView

        AddHandler MTDefs.Table.RowChanged, AddressOf OnDefRowChanged

        ' Raises change notifications for these two property names so that bindings re-read them
        ' against the reloaded table.
        OnPropertyChanged("ColumnGesetzExists")
        OnPropertyChanged("ColumnGewaehrExists")
    End Sub

    Private Sub LoadObjectTypes()
        ObjectTypes = DBLayerWI.SelectAllObjectTypes(m_ds).DefaultView
    End Sub

    Private Sub LoadIntervallTypes()
        IntervallTypes = DBLayerWI.SelectMTIntervallTypes(m_ds).DefaultView
    End Sub

    ''' <summary>
    ''' Runs after any row of the definitions table changes. A row whose Name is DBNull or empty
    ''' gets a RowError, which OnCanSaveMTDef reads through HasErrors to block saving; a named row
    ''' has its errors cleared. Detached rows are skipped. Exceptions are shown in a message box
    ''' instead of passing into the DataTable event.
    ''' </summary>
    Private Sub OnDefRowChanged(sender As Object, e As DataRowChangeEventArgs)
        Try
            If e.Row.RowState <> DataRowState.Detached Then
                If e.Row("Name") Is DBNull.Value OrElse e.Row("Name") = String.Empty Then
                    e.Row.RowError = "Der Name darf nicht leer sein!"
                Else
                    e.Row.ClearErrors()
                End If
            End If

            ' A row change can add or remove pending changes or errors, so the three commands that
            ' depend on them are re-queried.
            Me.m_CommandSaveMTDef.RaiseCanExecuteChanged()
            Me.m_CommandRejectChanges.RaiseCanExecuteChanged()
            Me.m_CommandClose.RaiseCanExecuteChanged()
        Catch ex As Exception
            MsgBox("Fehler beim Ändern eines Werts in der Zeile." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    ''' <summary>
    ''' The DefView and TypeView commands share OnChangeView, which toggles the mode; their
    ''' CanExecute methods enable only the command that leads to the other view.
    ''' </summary>
    Private Sub InitCommands()
        m_CommandSaveMTDef = New DelegateCommand(Of String)(AddressOf OnSaveMTDef, AddressOf OnCanSaveMTDef)
        m_CommandRejectChanges = New DelegateCommand(Of String)(AddressOf OnRejectMTDefChanges, AddressOf OnCanRejectMTDefChanges)
        m_CommandDeleteMTDef = New DelegateCommand(Of String)(AddressOf OnDeleteMTDef, AddressOf OnCanDeleteMTDef)
        m_CommandDefView = New DelegateCommand(Of String)(AddressOf OnChangeView, AddressOf OnCanDefView)
        m_CommandTypeView = New DelegateCommand(Of String)(AddressOf OnChangeView, AddressOf OnCanTypeView)
        m_CommandAssign = New DelegateCommand(Of String)(AddressOf OnAssign, AddressOf OnCanAssign)
        m_CommandClose = New DelegateCommand(Of String)(AddressOf OnClose, AddressOf OnCanClose)
        m_CommandJoinDefinitions = New DelegateCommand(Of String)(AddressOf OnJoinDefinitions, AddressOf OnCanJoinDefinitions)
    End Sub

    Public ReadOnly Property CommandAssign As DelegateCommand(Of String)
        Get
            Return Me.m_CommandAssign
        End Get
    End Property

    Public ReadOnly Property CommandTypeView As DelegateCommand(Of String)
        Get
            Return Me.m_CommandTypeView
        End Get
    End Property

    Public ReadOnly Property CommandDefView As DelegateCommand(Of String)
        Get
            Return Me.m_CommandDefView
        End Get
    End Property

    Public ReadOnly Property CommandClose
        Get
            Return Me.m_CommandClose
        End Get
    End Property

    Public ReadOnly Property CommandRejectChanges As DelegateCommand(Of String)
        Get
            Return Me.m_CommandRejectChanges
        End Get
    End Property

    Public ReadOnly Property CommandSaveMTDef As DelegateCommand(Of String)
        Get
            Return Me.m_CommandSaveMTDef
        End Get
    End Property

    Public ReadOnly Property CommandDeleteMTDef As DelegateCommand(Of String)
        Get
            Return Me.m_CommandDeleteMTDef
        End Get
    End Property

    Public ReadOnly Property CommandJoinDefinitions As DelegateCommand(Of String)
        Get
            Return Me.m_CommandJoinDefinitions
        End Get
    End Property

    Public ReadOnly Property CommandAssignContext As DelegateCommand(Of Integer)
        Get
            Return Me.m_CommandAssignContexts
        End Get
    End Property


    ''' <summary>
    ''' Added rows are inserted column by column through InsertMaintainDefinition, and modified rows
    ''' are passed whole to UpdateMaintainDefinition. Afterwards the table is accepted and
    ''' LoadDefinitions fetches a fresh one, so the grid shows the stored rows.
    ''' </summary>
    Private Sub OnSaveMTDef(param As String)
        Dim conv As New X6TimeToDateConverter
        ' GetChanges returns a new table, so R is a copy. Setting INTERVALL on it changes only
        ' what is sent to the database, not the row shown in the grid.
        For Each R As DataRow In Me.MTDefs.Table.GetChanges(DataRowState.Added Or DataRowState.Modified).Rows
            Dim GL_ID As Integer
            If Not IsDBNull(R("Grundlage_id")) Then
                GL_ID = R("Grundlage_id")
            End If
            ' A definition saved without an interval gets interval 1.
            If IsDBNull(R("INTERVALL")) Then
                R("INTERVALL") = 1
            End If

            If R.RowState = DataRowState.Added Then
                ' A DBNull continue_on_exceeded is passed as Nothing; the other columns are passed
                ' as read from the row.
                Dim cont_on_exceeded As Object = If(IsDBNull(R("continue_on_exceeded")), Nothing, R("continue_on_exceeded"))
                DBLayerWI.InsertMaintainDefinition(Me.m_ds, Nothing, False, True, R("Name").ToString, R("Description").ToString, R("Comment").ToString, "", R("def_type_id"), R("Number").ToString, R("grundlage_id"), R("intervall"), R("intervall_type_id"), R("guelt_von"), R("guelt_bis"), R("guelt_bem"), Nothing, Nothing, Nothing, cont_on_exceeded, Me.m_AppSpace.SecurityProvider.UID)
            ElseIf R.RowState = DataRowState.Modified Then
                DBLayerWI.UpdateMaintainDefinition(Me.m_ds, R, Me.m_AppSpace.SecurityProvider.UID)
            ElseIf R.RowState = DataRowState.Deleted Then
                DBLayerWI.DeleteMaintainDefinition(Me.m_ds, R("ID"))
            End If
        Next

        ' Commits the row states of the old table before LoadDefinitions replaces it.
        Me.MTDefs.Table.AcceptChanges()
        LoadDefinitions()
    End Sub

    ''' <summary>
    ''' Replacing the table in LoadDefinitions raises no RowChanged, so the commands that depend on
    ''' pending changes are re-queried here explicitly.
    ''' </summary>
    Private Sub OnRejectMTDefChanges(param As String)
        Me.MTDefs.Table.RejectChanges()
        LoadDefinitions()

        Me.m_CommandRejectChanges.RaiseCanExecuteChanged()
        Me.m_CommandSaveMTDef.RaiseCanExecuteChanged()
        Me.m_CommandClose.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' A stored definition (ID not DBNull) is deleted in the database at once, and then its row is
    ''' deleted in the grid. Deleting an Added row detaches it. A stored row is left as Deleted,
    ''' which GetChanges(Added Or Modified) excludes, so a delete never counts as a pending change.
    ''' </summary>
    Private Sub OnDeleteMTDef(param As String)
        If Me.SelectedDefinition IsNot Nothing Then
            If Me.SelectedDefinition("ID") IsNot DBNull.Value Then
                DBLayerWI.DeleteMaintainDefinition(Me.m_ds, Me.SelectedDefinition("ID"))
            End If
            CType(Me.SelectedDefinition, DataRowView).Row.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Leaving the definition view is refused while added or modified rows exist; leaving the type
    ''' view is always allowed. The assignment list is cleared because it belongs to the previous
    ''' mode's selection.
    ''' </summary>
    Private Sub OnChangeView(param As String)
        If Me.m_DefView AndAlso Me.m_CommandRejectChanges.CanExecute(Nothing) Then
            MsgBox("Es sind noch nicht alle Änderungen gespeichert!" & Chr(13) & "Sie müssen speichern, um in die Typansicht wechseln zu können!", MsgBoxStyle.OkOnly, "Typansicht...")
            Return
        End If
        Me.m_DefView = Not Me.m_DefView
        Me.m_TypeView = Not Me.m_TypeView
        Me.Assigns = Nothing
        OnPropertyChanged("DefView")
        OnPropertyChanged("TypeView")
        Me.m_CommandDefView.RaiseCanExecuteChanged()
        Me.m_CommandTypeView.RaiseCanExecuteChanged()
        Me.m_CommandAssign.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Opens a modal 800 by 600 assignment dialog for the selected definition or the selected type,
    ''' and passes it that row's UID.
    ''' </summary>
    Private Sub OnAssign(param As String)
        If Me.m_CommandRejectChanges.CanExecute(Nothing) Then
            MsgBox("Es sind noch nicht alle Änderungen gespeichert!" & Chr(13) & "Sie müssen speichern, um Zuweisung erstellen zu können!", MsgBoxStyle.OkOnly, "Zuweisung...")
            Return
        End If
        If Me.m_DefView Then
            Dim D As FDialog = FDialog.CreateDialog(Of MTAssignTypeToDefinition, MTAssignTypeToDefinitionViewModel)("Zuweisung", Me.m_Container, False)
            CType(D.UIPart.ViewModel, MTAssignTypeToDefinitionViewModel).DefUid = Me.SelectedDefinition("DEF_UID")
            D.Width = 800
            D.Height = 600
            D.ShowDialog()

            ' Assigning the selection to itself runs the setter again, which reloads Assigns with
            ' whatever the dialog changed.
            Me.SelectedDefinition = Me.SelectedDefinition
        Else
            Dim D As FDialog = FDialog.CreateDialog(Of MTAssignDefinitionToType, MTAssignDefinitionToTypeViewModel)("Zuweisung", Me.m_Container, False)
            CType(D.UIPart.ViewModel, MTAssignDefinitionToTypeViewModel).TypeUid = Me.SelectedType("TYPE_UID")
            D.Width = 800
            D.Height = 600
            D.ShowDialog()

            Me.SelectedType = Me.SelectedType
        End If
    End Sub

    ''' <summary>
    ''' GetChanges returns Nothing when no row is added or modified, and then save is disabled.
    ''' Otherwise any changed row with an error disables it; for example, two new rows with one left
    ''' unnamed give False.
    ''' </summary>
    Private Function OnCanSaveMTDef(param As String) As Boolean
        Dim CHLs As DataTable = Me.MTDefs.Table.GetChanges(DataRowState.Added Or DataRowState.Modified)
        If CHLs IsNot Nothing Then
            For Each R As DataRow In CHLs.Rows
                If R.HasErrors Then
                    Return False
                End If
            Next

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True while added or modified rows exist. OnChangeView, OnAssign and OnCanClose also use this
    ''' as their test for unsaved changes.
    ''' </summary>
    Private Function OnCanRejectMTDefChanges(param As String) As Boolean
        If Me.MTDefs.Table.GetChanges(DataRowState.Added Or DataRowState.Modified) IsNot Nothing Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A row that was never saved (ID DBNull) can always be deleted. A stored row can be deleted
    ''' only when HasDefinitionInstances reports no instances. Anything other than a DataRowView
    ''' gives False.
    ''' </summary>
    Private Function OnCanDeleteMTDef(param As String) As Boolean
        If Me.SelectedDefinition IsNot Nothing Then
            If TypeOf (Me.SelectedDefinition) Is DataRowView Then
                If Me.SelectedDefinition("ID") IsNot DBNull.Value Then
                    Return Not DBLayerWI.HasDefinitionInstances(Me.m_ds, Me.SelectedDefinition("ID"))
                End If
                Return True
            End If
        End If
        Return False
    End Function

    Private Function OnCanTypeView(param As String) As Boolean
        Return Me.m_DefView
    End Function

    Private Function OnCanDefView(param As String) As Boolean
        Return Me.m_TypeView
    End Function

    Private Function OnCanAssign(param As String) As Boolean
        ' AndAlso binds tighter than OrElse, so this reads as: the definition view with a selected
        ' definition that has a DEF_UID, or the type view with a selected type that has a
        ' TYPE_UID. For example, the type view with SelectedType Nothing gives False.
        Return Me.m_DefView AndAlso (TypeOf (Me.SelectedDefinition) Is DataRowView AndAlso Me.SelectedDefinition("DEF_UID") IsNot DBNull.Value) OrElse (Me.m_TypeView AndAlso TypeOf (Me.SelectedType) Is DataRowView AndAlso Me.SelectedType("TYPE_UID") IsNot DBNull.Value)
    End Function

    ''' <summary>
    ''' Close is enabled only when no added or modified rows are pending.
    ''' </summary>
    Private Function OnCanClose(param As String) As Boolean
        Return Not Me.m_CommandRejectChanges.CanExecute(Nothing)
    End Function

    Private Sub OnClose(param As String)

    End Sub

    Private Sub OnJoinDefinitions(param As String)

    End Sub

    Private Function OnCanJoinDefinitions(param As String) As Boolean
        ' Joining needs at least two selected definitions; a Nothing list gives False.
        Return Me.m_SelectedDefinitions IsNot Nothing AndAlso Me.m_SelectedDefinitions.Count > 1
    End Function


End Class
