' Lets a user tick which definitions belong to one type and writes those choices as assignment
' records. Setting TypeUid loads the definitions for that type and the current application space
' into a DataView, then hooks the table's row and column events. Date edits are checked in the
' column handler, and every edit re-evaluates the Save command. Save inserts, updates or deletes
' one assignment per changed row, then reloads the list so change tracking starts fresh. TypeUid
' must be set before Save's can-execute is queried, because OnCanSave reads
' AssignedDefinitions.Table.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH
Imports ISH.XMLStructure

Public Class MTAssignDefinitionToTypeViewModel
    Inherits ViewModelBase
    Private m_TypeUid As Guid
    Private m_AssignedDefinitions As DataView
    Private m_SelectedDefinition As DataRowView
    Private m_SelectedDefinitions As IList
    Private m_CommandSave As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
    ''' <summary>
    ''' Re-entry guard for AssignRowChanged; while it is False, a nested row change skips the
    ''' refresh.
    ''' </summary>
    Private m_EnableEvents As Boolean = True

    ReadOnly Property CommandSave() As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandSave
        End Get
    End Property

    Property TypeUid() As Guid
        Get
            Return m_TypeUid
        End Get
        Set(ByVal value As Guid)
            m_TypeUid = value
            ' Each assignment reloads the list from the database, which replaces the previous
            ' table and drops any unsaved edits in it.
            GetAssignedDefinitions()
            OnPropertyChanged("TypeUid")
        End Set
    End Property

    Property AssignedDefinitions() As DataView
        Get
            Return m_AssignedDefinitions
        End Get
        Set(ByVal value As DataView)
            m_AssignedDefinitions = value
            OnPropertyChanged("AssignedDefinitions")
        End Set
    End Property

    Property SelectedDefinition() As DataRowView
        Get
            Return m_SelectedDefinition
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedDefinition = value
            OnPropertyChanged("SelectedDefinition")
        End Set
    End Property

    Property SelectedDefinitions() As IList
        Get
            Return m_SelectedDefinitions
        End Get
        Set(ByVal value As IList)
            m_SelectedDefinitions = value
            ' The join command depends on how many items are selected, so its enabled state is
            ' refreshed on every new selection.
            CommandJoinDefinitions.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedDefinitions")
        End Set
    End Property


    Public Sub New(ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator,
                   ByVal appSpace As ApplicationSpace, ByVal container As Unity.IUnityContainer,
                   ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        m_CommandSave = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)(AddressOf OnSave, AddressOf OnCanSave)
    End Sub

    Private Sub AssignCellChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' String.Contains does a substring test against the joined names, so edits to either date
        ' column pass this filter.
        If "guelt_von;guelt_bis".Contains(e.Column.ColumnName) Then
            ' A DBNull cell becomes an empty Date?, so a missing bound reads as "no value" instead
            ' of failing the cast.
            Dim guelt_von As Date? = If(IsDBNull(e.Row("guelt_von")), Nothing, e.Row("guelt_von"))
            Dim guelt_bis As Date? = If(IsDBNull(e.Row("guelt_bis")), Nothing, e.Row("guelt_bis"))
            ' If either date is empty, the range counts as open and no error is set.
            If guelt_von.HasValue AndAlso guelt_bis.HasValue Then
                ' When the start is later than the end, only the edited column gets the error;
                ' equal dates count as valid. Any column error makes Table.HasErrors true, which
                ' blocks Save.
                If guelt_von > guelt_bis Then
                    e.Row.SetColumnError(e.Column.ColumnName, "Gültig von muss vor Gültig bis sein.")
                Else
                    e.Row.SetColumnError("guelt_von", "")
                    e.Row.SetColumnError("guelt_bis", "")
                End If
            Else
                ' An open range is valid, so an earlier range error goes too.
                e.Row.SetColumnError("guelt_von", "")
                e.Row.SetColumnError("guelt_bis", "")
            End If
            ' The error state may have just changed, and OnCanSave depends on it.
            CommandSave.RaiseCanExecuteChanged()
        End If
    End Sub

    Private Sub AssignRowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' If raising CanExecuteChanged leads back into another row change, the flag stops that
        ' nested run.
        If m_EnableEvents Then
            m_EnableEvents = False
            Try
                CommandSave.RaiseCanExecuteChanged()
            Catch ex As Exception
                LogHandler.LogError(GetType(MTAssignTypeToDefinitionViewModel), "AssignRowChanged", ex)
            End Try
            m_EnableEvents = True
        End If
    End Sub

    Private Sub GetAssignedDefinitions()
        Dim dt As DataTable = DBLayerWI.SelectTypeAssignedDefinitionsList(m_ds, m_TypeUid, m_AppSpace.Id)
        ' Marks the freshly loaded rows as unchanged, so GetChanges later reports only the user's
        ' edits. Without this, Save could be enabled right after loading.
        dt.AcceptChanges()
        AssignedDefinitions = dt.DefaultView
        ' The handlers are attached to each newly loaded table, so edits in the current list are
        ' tracked.
        AddHandler AssignedDefinitions.Table.RowChanged, AddressOf AssignRowChanged
        AddHandler AssignedDefinitions.Table.ColumnChanged, AddressOf AssignCellChanged
    End Sub

    Private Function OnCanSave(ByVal param As String) As Boolean
        ' GetChanges returns Nothing when no row is added or modified. Save therefore needs at
        ' least one edit and no column error anywhere in the table.
        Return AssignedDefinitions.Table.GetChanges(DataRowState.Added Or DataRowState.Modified) IsNot Nothing AndAlso Not AssignedDefinitions.Table.HasErrors
    End Function

    Private Sub OnSave(ByVal param As String)
        ' Unassigning is a modified row with DEF_ASSIGNED False rather than a deleted row, so
        ' requesting only Added and Modified still covers removals.
        For Each row As DataRow In AssignedDefinitions.Table.GetChanges(DataRowState.Added Or DataRowState.Modified).Rows
            ' A ticked row with no ASSIGN_UID gets an insert, and a ticked row that has one gets
            ' an update. An unticked row with an ASSIGN_UID is deleted, and an unticked row
            ' without one is left alone.
            If CBool(row("DEF_ASSIGNED")) Then
                If row("ASSIGN_UID") Is DBNull.Value Then
                    DBLayerWI.InsertAssign(m_ds, row("DEF_UID"), TypeUid, Nothing, m_AppSpace.SecurityProvider.UID)
                Else
                    DBLayerWI.UpdateAssign(m_ds, row("ASSIGN_UID"), TypeUid, Nothing)
                End If
            Else
                If row("ASSIGN_UID") IsNot DBNull.Value Then
                    DBLayerWI.DeleteAssign(m_ds, row("ASSIGN_UID"))
                End If
            End If
        Next
        ' Reloading replaces the table and clears its change state, so the following refresh
        ' disables Save.
        GetAssignedDefinitions()
        CommandSave.RaiseCanExecuteChanged()
    End Sub

    Public ReadOnly Property CommandJoinDefinitions() As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandJoinDefinitions
        End Get
    End Property
    ''' <summary>
    ''' This field initializer runs during construction, so the command exists before the
    ''' SelectedDefinitions setter calls RaiseCanExecuteChanged on it.
    ''' </summary>
    Private m_CommandJoinDefinitions As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String) = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)(AddressOf OnJoinDefinitions, AddressOf OnCanJoinDefinitions)

    Private Sub OnJoinDefinitions(ByVal param As String)

    End Sub

    Private Function OnCanJoinDefinitions(ByVal param As String) As Boolean
        ' Needs at least two selected items; no selection list or a single item disables joining.
        Return m_SelectedDefinitions IsNot Nothing AndAlso m_SelectedDefinitions.Count > 1
    End Function

End Class
