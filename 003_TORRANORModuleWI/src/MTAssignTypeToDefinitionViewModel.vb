' Edits the same assignment records from the definition side: for one definition it lists types
' with a per-type flag and stores the changes. Setting DefUid loads the list into a DataView and
' hooks the table's row and column events. Row changes re-evaluate Save, which is enabled only
' when the table has no errors and has added or modified rows. Save inserts, updates or deletes
' one assignment per changed row, then reloads the list, and shows an error message if a database
' call throws. DefUid must be set before Save's can-execute is queried.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH
Imports ISH.XMLStructure

Public Class MTAssignTypeToDefinitionViewModel
    Inherits ViewModelBase
    Private m_DefUid As Guid
    Private m_AssignedTypes As DataView
    Private m_SelectedType As DataRowView
    Private m_CommandSave As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
    Private m_EnableEvents As Boolean = True

    ReadOnly Property CommandSave() As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandSave
        End Get
    End Property

    Property DefUid() As Guid
        Get
            Return m_DefUid
        End Get
        Set(ByVal value As Guid)
            m_DefUid = value
            ' Each assignment reloads the list, which replaces the previous table and drops any
            ' unsaved edits in it.
            GetAssignedTypes()
            OnPropertyChanged("DefUid")
        End Set
    End Property

    Property AssignedTypes() As DataView
        Get
            Return m_AssignedTypes
        End Get
        Set(ByVal value As DataView)
            m_AssignedTypes = value
            OnPropertyChanged("AssignedTypes")
        End Set
    End Property

    Property SelectedType() As DataRowView
        Get
            Return m_SelectedType
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedType = value
            OnPropertyChanged("SelectedType")
        End Set
    End Property

    Public Sub New(ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator,
                   ByVal appSpace As ApplicationSpace, ByVal container As Unity.IUnityContainer,
                   ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        m_CommandSave = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)(AddressOf OnSave, AddressOf OnCanSave)
    End Sub

    Private Sub AssignCellChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

    End Sub

    Private Sub AssignRowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' Guards against a nested run if raising CanExecuteChanged leads back into another row
        ' change.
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

    Private Sub GetAssignedTypes()
        Dim dt As DataTable = DBLayerWI.SelectDefinitionAssignedTypesList(m_ds, Me.DefUid)
        AssignedTypes = dt.DefaultView
        ' The handlers are attached to each newly loaded table so its edits re-evaluate Save.
        AddHandler AssignedTypes.Table.RowChanged, AddressOf AssignRowChanged
        AddHandler AssignedTypes.Table.ColumnChanged, AddressOf AssignCellChanged
    End Sub

    Private Function OnCanSave(ByVal param As String) As Boolean
        ' A column error anywhere in the table blocks saving before the pending changes are even
        ' checked.
        If AssignedTypes.Table.HasErrors Then
            Return False
        End If
        ' GetChanges returns Nothing when there are no added or modified rows, so nothing to save
        ' means False.
        Return AssignedTypes.Table.GetChanges(DataRowState.Added Or DataRowState.Modified) IsNot Nothing
    End Function

    Private Sub OnSave(ByVal param As String)
        Try
            For Each row As DataRow In AssignedTypes.Table.GetChanges(DataRowState.Added Or DataRowState.Modified).Rows
                ' Any non-zero TYPE_ASSIGNED counts as ticked. Ticked rows without an ASSIGN_UID
                ' are inserted, and ticked rows with one are updated. Unticked rows with an
                ' ASSIGN_UID are deleted.
                If row("TYPE_ASSIGNED") <> 0 Then
                    If row("ASSIGN_UID") Is DBNull.Value Then
                        ' The definition comes from DefUid and the type from the row, and the
                        ' current user's UID is passed from the security provider.
                        DBLayerWI.InsertAssign(m_ds, DefUid, row("TYPE_UID"), Nothing, m_AppSpace.SecurityProvider.UID)
                    Else
                        Dim pTypeUid As Guid? = If(IsDBNull(row("TYPE_UID")), Nothing, row("TYPE_UID"))
                        DBLayerWI.UpdateAssign(m_ds, row("ASSIGN_UID"), row("TYPE_UID"), Nothing)
                    End If
                Else
                    If row("ASSIGN_UID") IsNot DBNull.Value Then

                        DBLayerWI.DeleteAssign(m_ds, row("ASSIGN_UID"))
                    End If
                End If
            Next
            ' The reload sits inside the Try. If a row fails, the table is not reloaded, and
            ' assignments written for earlier rows stay saved.
            GetAssignedTypes()
            CommandSave.RaiseCanExecuteChanged()
        Catch ex As Exception
            ' Any exception from the loop or the reload ends the save here and is shown to the
            ' user.
            LogHandler.ShowError(GetType(MTAssignTypeToDefinitionViewModel), "Fehler beim Speichern der Zuweisungen.", ex)
        End Try


    End Sub

End Class
