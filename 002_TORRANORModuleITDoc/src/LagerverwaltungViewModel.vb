' Manages storage locations (Lager) and their minimum stock levels through bound DataViews. The
' constructor registers four named commands and loads the Liegenschaften list and the Lager table.
' Choosing a Lager loads its minimum stock rows. Edits in either table fire RowChanged handlers
' that call Save right away. Save writes only modified rows and accepts the changes, using the
' m_RejectEvents flag to ignore the RowChanged events it raises itself. OnCommandExecuted follows
' edit and view commands from elsewhere to track the current element, which the room-bound insert
' command needs.
Imports TORRANOR.Framework.Core
Imports System.Data
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework
Imports ISH.XMLStructure
Imports System.ComponentModel
Imports ISH.PlugIn
Imports ISH.PlugInLib
Imports ISH.IO
Imports System.Data.SqlClient
Imports Microsoft.Practices.Prism.Events
Imports GarlaRen
Imports TORRANOR.Framework.Core.ModuleLayers
Imports ISH.BLL
Imports System.Windows

Public Class LagerverwaltungViewModel
    Inherits ViewModelBase

    Private m_Lager As DataView
    Private m_SelectedLager As DataRowView
    Private m_SelectedEntry As PIDXEntry
    Private m_ShowDeleted As Boolean = False
    Private m_MindestBestand As DataView
    Private m_NewName As String = String.Empty
    ''' <summary>
    ''' Placeholder text shown until an edit or view command supplies an element.
    ''' </summary>
    Private m_CurrentElement As String = "(keine Auswahl)"

    Public ReadOnly Property Lager As DataView
        Get
            Return m_Lager
        End Get
    End Property

    Public Property SelectedLager As DataRowView
        Get
            Return m_SelectedLager
        End Get
        Set(value As DataRowView)
            m_SelectedLager = value
            ' Minimum stock is reloaded for the new row before listeners are notified, so bindings
            ' see matching data.
            QueryMindestBestand()
            OnPropertyChanged("SelectedLager")
        End Set
    End Property

    Public Property NewName As String
        Get
            Return m_NewName
        End Get
        Set(value As String)
            m_NewName = value
            OnPropertyChanged("NewName")
            ' The insert commands depend on NewName, so their enabled state is checked again.
            RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property CurrentElement As String
        Get
            Return m_CurrentElement
        End Get
        Set(value As String)
            m_CurrentElement = value
            OnPropertyChanged("CurrentElement")
        End Set
    End Property

    Public Property ShowDeleted As Boolean
        Get
            Return m_ShowDeleted
        End Get
        Set(value As Boolean)
            m_ShowDeleted = value
            FilterLager()
            OnPropertyChanged("ShowDeleted")
        End Set
    End Property

    Public Property MindestBestand As DataView
        Get
            Return m_MindestBestand
        End Get
        Set(value As DataView)
            m_MindestBestand = value
            OnPropertyChanged("MindestBestand")
        End Set
    End Property

    Public Sub New(container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' Commands are registered by name, and each pairs an action with a can-execute predicate.
        RegisterCommand(Of Object)("InsertCurrentCommand", AddressOf OnInsertCurrent, AddressOf OnCanInsertCurrent)
        RegisterCommand(Of Object)("InsertVirtualCommand", AddressOf OnInsertVirtual, AddressOf OnCanInsertVirtual)
        RegisterCommand(Of DataRowView)("DeleteCommand", AddressOf OnDelete, AddressOf OnCanDelete)
        RegisterCommand(Of DataRowView)("RestoreCommand", AddressOf OnRestore, AddressOf OnCanRestore)

        QueryLiegenschaften()
        QueryLager()
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Only edit and view commands change the current entry, and their parameter must be a
        ' SingleEntryCommandParameter.
        If e.Command.Name = "TORRANOR_Object_Edit" OrElse e.Command.Name = "TORRANOR_Object_View" Then
            m_SelectedEntry = DirectCast(e.Param, TORRANOR.Framework.Core.SingleEntryCommandParameter).PIDXEntry
            CurrentElement = m_SelectedEntry.NameWE
        End If

        ' Runs after every command, because the outcome of OnCanInsertCurrent depends on the
        ' tracked entry.
        RaiseCanExecuteChanged()
    End Sub

    Private Sub QueryLiegenschaften()
        Liegenschaften = FMLiegenschaftsLayer.SelectLiegList(m_ds, True, PlugInManager.Instance.SecurityProvider).DefaultView
    End Sub

    Public Property Liegenschaften As DataView


    Private Sub QueryLager()

        Try
            ' The table is loaded only while the base class has a selected element; otherwise
            ' Lager is cleared.
            If m_SelectedElement IsNot Nothing Then
                Dim table As DataTable = ModuleLayers.ITDoc.DBLayerITDoc.SelectLager(m_ds)
                ' IsRoom is a computed expression column that is the inverse of IsVirtual; it
                ' exists only in the local table.
                table.Columns.Add("IsRoom", GetType(Boolean), "not IsVirtual")
                If table IsNot Nothing Then
                    ' Subscribing to RowChanged makes grid edits persist immediately through Save.
                    AddHandler table.RowChanged, AddressOf OnLagerRowChanged
                    m_Lager = table.DefaultView
                Else
                    m_Lager = Nothing
                End If
            Else
                m_Lager = Nothing
            End If

            OnPropertyChanged("Lager")

            ' Each reload creates a new DataView with no filter, so the deleted-row filter must be
            ' applied again.
            FilterLager()
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(LagerverwaltungViewModel), "Fehler beim Laden der Lager.", ex)
        End Try
    End Sub

    Private Sub QueryMindestBestand()
        Try
            If m_SelectedLager IsNot Nothing Then
                Dim table As DataTable = ModuleLayers.ITDoc.DBLayerITDoc.SelectLagerMindestbestand(m_ds, m_SelectedLager("ID"))
                If table IsNot Nothing Then
                    AddHandler table.RowChanged, AddressOf OnMindestbestandRowChanged
                    MindestBestand = table.DefaultView
                Else
                    MindestBestand = Nothing
                End If
            Else
                MindestBestand = Nothing
            End If
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(LagerverwaltungViewModel), "Fehler beim Laden der Mindestbestände.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set while Save runs, because AcceptChanges raises RowChanged again and would otherwise call
    ''' Save recursively.
    ''' </summary>
    Private m_RejectEvents As Boolean = False

    Private Sub OnMindestbestandRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            Save()
        End If
    End Sub

    Private Sub FilterLager()
        If Lager IsNot Nothing Then
            If Me.ShowDeleted Then
                Lager.RowFilter = ""
            Else
                ' By default soft-deleted rows are hidden; ShowDeleted removes the filter.
                Lager.RowFilter = "IsDeleted=False"
            End If
        End If

        ' Pumps pending Windows Forms messages so the refreshed grid draws before the commands are
        ' checked again.
        System.Windows.Forms.Application.DoEvents()
        RaiseCanExecuteChanged()
    End Sub

    Private Sub OnInsertCurrent(param As Object)
        If ModuleLayers.ITDoc.DBLayerITDoc.IsLagerNameUnique(m_ds, NewName) Then
            ModuleLayers.ITDoc.DBLayerITDoc.InsertLager(m_ds, m_SelectedEntry.RkvId, NewName)
            QueryLager()
            ' Count covers only rows visible under the current filter, so a first visible Lager
            ' becomes the default. Setting IsDefault fires RowChanged, and Save then writes it to
            ' the database.
            If m_Lager.Count = 1 Then
                m_Lager(0)("IsDefault") = True
            End If

            NewName = String.Empty
        Else
            MsgBox("Der Lagername ist nicht eindeutig.", MsgBoxStyle.Information, "Neues Lager...")
        End If
        RaiseCanExecuteChanged()
    End Sub

    Private Function OnCanInsertCurrent(param As Object) As Boolean
        ' Requires a non-empty name and a tracked entry of the virtual room type that has an RkvId
        ' and is not already a Lager.
        If (NewName <> String.Empty) AndAlso m_SelectedEntry IsNot Nothing AndAlso m_SelectedEntry.TypeId = FixedGUIDs.PidxView_VirtualRoom_TypeUid AndAlso
            (m_SelectedEntry.RkvId <> String.Empty) AndAlso Not ModuleLayers.ITDoc.DBLayerITDoc.IsLager(m_ds, m_SelectedEntry.RkvId) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub OnInsertVirtual(param As Object)
        If ModuleLayers.ITDoc.DBLayerITDoc.IsLagerNameUnique(m_ds, NewName) Then
            ModuleLayers.ITDoc.DBLayerITDoc.InsertVirtualLager(m_ds, NewName)
            QueryLager()
            If m_Lager.Count = 1 Then
                m_Lager(0)("IsDefault") = True
            End If

            NewName = String.Empty
        Else
            MsgBox("Der Lagername ist nicht eindeutig.", MsgBoxStyle.Information, "Neues Lager...")
        End If
        RaiseCanExecuteChanged()
    End Sub

    Private Function OnCanInsertVirtual(param As Object) As Boolean
        ' When NewName is empty the function falls through and returns the default False.
        If (NewName <> String.Empty) Then
            Return True
        End If
    End Function


    Private Sub OnDelete(param As DataRowView)
        If param IsNot Nothing Then
            Dim components As DataTable = ModuleLayers.ITDoc.DBLayerITDoc.SelectComponentsInLager(m_ds, param("ID"))
            ' Confirmation is asked only when the Lager still holds components; an empty Lager is
            ' deleted without asking.
            If components.Rows.Count = 0 OrElse MsgBox("Möchten Sie das ausgewählte Lager auflösen?" + vbNewLine + "Es muss ein anderes Lager für die Geräte ausgewählt werden.", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Lager auflösen...") = MsgBoxResult.Yes Then
                Try
                    If components.Rows.Count > 0 Then
                        ' The Lager is soft-deleted before the selector opens, and UnDeleteLager
                        ' restores it if the components are not moved.
                        ModuleLayers.ITDoc.DBLayerITDoc.DeleteLager(m_ds, param("ID"))

                        Dim newLager As DataRowView = Nothing
                        Dim dialog As FDialog = FDialog.CreateDialog(Of LagerSelector)("Lager auswählen", m_Container)
                        dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
                        dialog.SizeToContent = SizeToContent.WidthAndHeight
                        ' The first component's RKV id supplies the Liegenschaft preset: its first
                        ' six characters, so an id of length ten passes characters one to six.
                        Dim rkvId As String = ModuleLayers.ITDoc.DBLayerITDoc.GetRKV_IDbyNumber(m_ds, components.Rows(0)("kom_komponente").ToString(), m_AppSpace)
                        If rkvId <> String.Empty AndAlso rkvId.Length >= 6 Then
                            DirectCast(dialog.UIPart, LagerSelector).SetLiegID(rkvId.Substring(0, 6))
                        End If
                        dialog.ShowDialog(System.Diagnostics.Process.GetCurrentProcess.MainWindowHandle)
                        If dialog.UIPart.DialogResult Then
                            newLager = DirectCast(dialog.UIPart, LagerSelector).SelectedLager
                        End If

                        If newLager IsNot Nothing Then
                            Try
                                ' All component moves share one transaction; on failure it is
                                ' rolled back and the old Lager is undeleted.
                                m_ds.BeginTransaction()
                                For Each dr As DataRow In components.Rows
                                    ' Each component is stored in the chosen Lager using that
                                    ' row's RKV_ID and ID, recorded against the current user.
                                    ModuleLayers.ITDoc.DBLayerITDoc.StoreComponent(m_ds, dr("kom_komponente").ToString(), m_AppSpace, newLager("RKV_ID").ToString(), newLager("ID"), GarlaRen.DRARALIOSecurityProvider.CurrentUser.ID)
                                Next
                                m_ds.CommitTransaction()
                                MsgBox("Das Lager wurde aufgelöst und die Komponente(n) wurde(n) erfolgreich ins neue Lager verschoben.", MsgBoxStyle.Information, "Lager auflösen...")
                            Catch ex As Exception
                                m_ds.RollbackTransaction()
                                ModuleLayers.ITDoc.DBLayerITDoc.UnDeleteLager(m_ds, param("ID"))
                                ISH.LogHandler.ShowError(GetType(LagerverwaltungViewModel), "Beim Auflösen des Lagers ist ein Fehler aufgetreten, die Änderungen werden rückgängig gemacht.", "Lager auflösen...", ex)
                            End Try
                        Else
                            ModuleLayers.ITDoc.DBLayerITDoc.UnDeleteLager(m_ds, param("ID"))
                            MsgBox("Es wurde kein neues Lager ausgewählt, das ausgewählte Lager wird nicht aufgelöst.", MsgBoxStyle.Information, "Lager auflösen...")
                        End If
                    Else
                        ModuleLayers.ITDoc.DBLayerITDoc.DeleteLager(m_ds, param("ID"))
                    End If
                Catch ex As Exception
                    ' Errors outside the relocation transaction are only logged, not shown to the
                    ' user.
                    ISH.LogHandler.LogError(GetType(LagerverwaltungViewModel), ex.Message, ex)
                End Try
            End If
        End If

        ' Reloads whatever the outcome, so the grid reflects the database state.
        QueryLager()
        RaiseCanExecuteChanged()
    End Sub

    Private Function OnCanDelete(param As DataRowView) As Boolean
        If param IsNot Nothing Then
            ' A Lager can be deleted only if it is not already flagged as deleted; OnCanRestore is
            ' the exact opposite.
            Return Not param("IsDeleted")
        Else
            Return False
        End If
    End Function

    Private Sub OnRestore(param As DataRowView)
        If param IsNot Nothing Then
            ModuleLayers.ITDoc.DBLayerITDoc.UnDeleteLager(m_ds, param("ID"))
        End If

        QueryLager()
        RaiseCanExecuteChanged()
    End Sub

    Private Function OnCanRestore(param As DataRowView) As Boolean
        If param IsNot Nothing Then
            Return param("IsDeleted")
        Else
            Return False
        End If
    End Function

    Private Sub OnLagerRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then
            Save()
        End If
    End Sub

    Private Sub Save()
        m_RejectEvents = True
        Try

        ' The ModifiedCurrent row state limits the view to edited rows, so unchanged and newly
        ' added rows are not written.
        Dim view As DataView = New DataView(Lager.Table, "", "", DataViewRowState.ModifiedCurrent)
        For Each row As DataRowView In view
            ModuleLayers.ITDoc.DBLayerITDoc.SelectLagerByID(m_ds, row("ID"))
            ' ToString turns a DBNull Kostenstelle into an empty string before the update.
            ModuleLayers.ITDoc.DBLayerITDoc.UpdateLager(m_ds, row("Name"), row("IsDefault"), row("ID"), row("Kostenstelle").ToString(), CBool(row("IsElimination")), CBool(row("IsNeugeraete")), row("RKV_ID"), row("Liegenschaft"), True)
        Next

        ' Accepting the changes resets the row states, so the same rows are not sent again on the
        ' next Save.
        Lager.Table.AcceptChanges()

        If MindestBestand IsNot Nothing Then
            view = New DataView(MindestBestand.Table, "", "", DataViewRowState.ModifiedCurrent)
            For Each row As DataRowView In view
                ' Minimum stock rows are always written against the currently selected Lager's ID.
                ModuleLayers.ITDoc.DBLayerITDoc.UpdateMindestbestand(m_ds, m_SelectedLager("ID"), row("UID"), row("Mindestbestand"))
            Next

            MindestBestand.Table.AcceptChanges()
        End If

        System.Windows.Forms.Application.DoEvents()

        Finally
            ' The flag is reset even when an update throws; the exception itself reaches the
            ' RowChanged caller.
            m_RejectEvents = False
        End Try

        RaiseCanExecuteChanged()
    End Sub

End Class
