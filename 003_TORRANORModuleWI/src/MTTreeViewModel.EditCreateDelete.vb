' Provides the command handlers and their can-execute checks for editing, creating, deleting,
' deactivating and reactivating maintenance assignments in the tree. Each OnCan function first
' rejects template regions, then asks the application space whether the command may run, then
' checks security against a node's HID; most also ask DBLayerWI whether instances exist or whether
' the definition is manual. The handlers read the current selection from SelectedMaintains, make
' changes through MTEditViewModel dialogs or DBLayerWI calls against m_ds, and end with
' QueryMaintainNodes so the tree shows the new state. Edit and delete act only on the first
' selected node, while deactivate and reactivate act on every selected node.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Module.WI.Dialogs
Imports ISH
Imports ISH.Localization
Imports ISH.Wpf.Controls.TreeGrid
Imports MahApps.Metro.Controls.Dialogs
Imports TORRANOR.Framework
Imports System.Windows.Forms
Imports ISH.Wpf.Controls.AutoCompleteTextBox
Imports ISH.Localization.ISHCulture
Imports System.Xml.XPath
Imports MahApps.Metro.Controls
Imports ISH.Wpf.Windows
Imports System.Windows.Controls
Imports System.IO.Compression
Imports ISH.Wpf.Controls.DiffDialog
Imports ISH.Wpf.Integration.EmbeddedComponents
Imports ISH.Wpf.CustomComponents
Imports ISH.XMLStructure
Imports ISH.BLL
Imports Xceed.Wpf.Toolkit
Imports TORRANOR.Framework.Core.ModuleLayers
Imports TORRANOR.Framework.Core.SecurityProvider
Imports TORRANOR.Framework.Core.Utils
Imports TORRANOR.Module.WI.Dialogs.CustomDialogs
Imports System.Windows.Threading
Imports Microsoft.Practices.Unity

Partial Public Class MTTreeViewModel
    Inherits ViewModelBase

#Region "Methods"

#Region "Edit"
    ''' <summary>
    ''' Opens the MTEdit dialog for the first selected node, using a fresh MTEditViewModel resolved
    ''' from the container and seeded with the node's HID and assign id. The tree is reloaded only
    ''' when the dialog returns True. An empty selection throws inside the Try and is shown through
    ''' LogHandler.
    ''' </summary>
    Private Sub OnEditMT(ByVal param As String)
        Try
            Dim selMT As HierachicalDataViewTreeNode = CType(SelectedMaintains(0), HierachicalDataViewTreeNode)
            Dim dlg As FDialog = FDialog.CreateDialog(Of MTEdit)(SR.GetResource("TORRANOR.Modules.WI.DialogHeader$EDIT_MT", selMT.Item("PIDX_NAME").ToString, selMT.Item("PIDX_HID").ToString), m_Container, False)

            DirectCast(dlg.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of MTEditViewModel)
            DirectCast(DirectCast(dlg.UIPart, IUIPart).ViewModel, MTEditViewModel).HID = selMT.Item("PIDX_HID")
            DirectCast(DirectCast(dlg.UIPart, IUIPart).ViewModel, MTEditViewModel).MTAssignId = selMT.Item("ASSIGN_UID")
            ' The interval can be changed only while the assign has no instances, as judged from
            ' the assign UID and the PIDX UID.
            DirectCast(DirectCast(dlg.UIPart, IUIPart).ViewModel, MTEditViewModel).EnableIntervalChange = Not TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.HasAssignInstances(m_ds, selMT.Item("ASSIGN_UID"), selMT.Item("PIDX_UID"))
            If dlg.ShowDialog Then
                Me.QueryMaintainNodes()
            End If
        Catch ex As System.Exception
            LogHandler.ShowError(GetType(MTTreeViewModel), SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_EDIT_MT"), ex)
        End Try
    End Sub
    ''' <summary>
    ''' The app-space and security checks here use WI_Create_Maintain. Editing is enabled only when
    ''' at least one node is selected, the single-definition view is showing, and the first node's
    ''' definition is manual.
    ''' </summary>
    Private Function OnCanEditMT(ByVal param As String) As Boolean
        If IsTemplateRegion Then Return False
        If Not m_AppSpace.CanCommandExecute(Commands.WI_Create_Maintain, param) Then Return False
        If Not AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Create_Maintain, Me.SelectedMaintain?("PIDX_HID").ToString) Then Return False
        If Not SelectedMaintains Is Nothing AndAlso SelectedMaintains.Count > 0 AndAlso ShowSingleMTDefinitionView AndAlso TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.IsDefinitionManual(m_ds, SelectedMaintains(0)("DEF_UID")) Then Return True
        Return False
    End Function
#End Region

#Region "Create"
    ''' <summary>
    ''' Opens the same MTEdit dialog with no assign id, bound to the OriginalHID of the current
    ''' element selection.
    ''' </summary>
    Private Sub OnCreateMT(ByVal param As String)
        Try
            Dim dlg As FDialog = FDialog.CreateDialog(Of MTEdit)(SR.GetResource("TORRANOR.Modules.WI.DialogHeader$CREATE_MT"), m_Container, False)

            DirectCast(dlg.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of MTEditViewModel)
            DirectCast(DirectCast(dlg.UIPart, IUIPart).ViewModel, MTEditViewModel).HID = Me.ElementSelection.OriginalHID
            ' The WI setting is read for this app space and compared in lower case, so "True" or
            ' "TRUE" turns ContinueOnExceeded on and any other value turns it off.
            Dim defaultContinue = DataSettings.SelectSetting(m_ds, "WI", "DEFAULT_CONTINUE_ON_EXCEEDED", m_AppSpace.Id)
            DirectCast(DirectCast(dlg.UIPart, IUIPart).ViewModel, MTEditViewModel).ContinueOnExceeded = defaultContinue.ToLower = "true"
            If dlg.ShowDialog Then
                Me.QueryMaintainNodes()
            End If
        Catch ex As System.Exception
            LogHandler.ShowError(GetType(MTTreeViewModel), SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_CREATE_MT"), ex)
        End Try
    End Sub
    ''' <summary>
    ''' Needs no selected maintenance node; only the template region, the app-space check and
    ''' security on the selected element's HID decide.
    ''' </summary>
    Private Function OnCanCreateMT(ByVal param As String) As Boolean
        If IsTemplateRegion Then Return False
        If Not m_AppSpace.CanCommandExecute(Commands.WI_Create_Maintain, param) Then Return False
        If Not AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Create_Maintain, m_SelectedElement?.HID.ToString) Then Return False
        Return True
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' After the user confirms, there are three outcomes. If the assign has instances, nothing is
    ''' deleted and a message is shown. If the definition is still used by other assigns, the
    ''' instances and the assign are deleted and the definition is kept. Otherwise the definition is
    ''' deleted as well. Instances go before the assign, and the assign before the definition.
    ''' </summary>
    Private Sub OnDeleteMT(ByVal param As String)
        Dim heading = SR.GetResource("TORRANOR.Modules.WI.DialogHeader$DELETE_MT")
        If MsgBox(SR.GetResource("TORRANOR.Modules.WI.MessageText$QUESTION_DELETE_MT"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, heading) = MsgBoxResult.Yes Then
            If TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.HasAssignInstances(m_ds, SelectedMaintains(0)("ASSIGN_UID"), SelectedMaintains(0)("PIDX_UID")) Then
                MsgBox(SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_DELETE_MT_OPENED"), MsgBoxStyle.Exclamation, heading)
            Else
                ' The Guid array holds the assign being removed; a True result keeps the
                ' definition alive.
                If TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.HasDefinitionAssigns(m_ds, SelectedMaintains(0)("DEF_UID"), New System.Guid() _
                        {SelectedMaintains(0)("ASSIGN_UID")}) Then
                    ' The message only informs the user; deletion of the instances and the assign
                    ' still goes ahead below.
                    MsgBox(SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_DELETE_MT_DEFUSED"), MsgBoxStyle.Exclamation, heading)

                    'Then delete only instances and the assign
                    TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.DeleteMaintainInstances(m_ds, SelectedMaintains(0)("PIDX_HID"), SelectedMaintains(0)("ASSIGN_UID"))
                    TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.DeleteAssign(m_ds, SelectedMaintains(0)("ASSIGN_UID"))
                    QueryMaintainNodes()
                Else
                    'First delete all instances
                    TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.DeleteMaintainInstances(m_ds, SelectedMaintains(0)("PIDX_HID"), SelectedMaintains(0)("ASSIGN_UID"))
                    'Then delete the assign
                    TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.DeleteAssign(m_ds, SelectedMaintains(0)("ASSIGN_UID"))
                    'Then delete the definition as it is manual
                    TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.DeleteMaintainDefinition(m_ds, SelectedMaintains(0)("DEF_UID"))
                    ' The tree is refreshed after the delete.
                    QueryMaintainNodes()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stricter than edit: exactly one node must be selected, in the single-definition view, with
    ''' no instances and a manual definition, and security must allow deletion for that node's HID.
    ''' </summary>
    Private Function OnCanDeleteMT(ByVal param As String) As Boolean
        If IsTemplateRegion Then Return False
        If Not m_AppSpace.CanCommandExecute(Commands.WI_Delete_Maintain, param) Then Return False
        If Not SelectedMaintains Is Nothing AndAlso SelectedMaintains.Count = 1 AndAlso ShowSingleMTDefinitionView Then
            If TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.HasAssignInstances(m_ds, SelectedMaintains(0)("ASSIGN_UID"), SelectedMaintains(0)("PIDX_UID")) Then
                Return False
            Else
                If TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.IsDefinitionManual(m_ds, SelectedMaintains(0)("DEF_UID")) AndAlso AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Delete_Maintain, SelectedMaintains(0)("PIDX_HID").ToString) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function
#End Region

#Region "Deactivate"
    ''' <summary>
    ''' Deactivates the assign of every selected node, skipping those already deactivated, and
    ''' refreshes the tree once after the loop. An exception part way through leaves the earlier
    ''' nodes deactivated and skips the refresh.
    ''' </summary>
    Private Sub OnDeactivateMT(ByVal param As String)
        Try
            Dim heading = SR.GetResource("TORRANOR.Modules.WI.DialogHeader$DEACTIVATE_MT")
            If MsgBox(SR.GetResource("TORRANOR.Modules.WI.MessageText$QUESTION_DEACTIVATE_MT"), MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, heading) = MsgBoxResult.Yes Then
                For Each mt In SelectedMaintains
                    ' Deactivation state is checked per assign and HID pair, so a mixed selection
                    ' only changes the assigns that are still active.
                    If Not TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.IsAssignDeactivated(m_ds, mt("ASSIGN_UID"), mt("PIDX_HID")) Then
                        TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.DeactivateAssign(m_ds, mt("ASSIGN_UID"), mt("PIDX_HID"))
                    End If
                Next
                QueryMaintainNodes()
            End If
        Catch ex As System.Exception
            LogHandler.ShowError(GetType(MTTreeViewModel), SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_DEACTIVATE_MT"), ex)
        End Try
    End Sub
    ''' <summary>
    ''' All or nothing: every selected node must have no instances, DEF_INACTIVE equal to 0, and
    ''' pass security for its HID. For example, with three nodes where the second has DEF_INACTIVE =
    ''' 1, the loop returns False at the second node. An empty or missing selection returns False.
    ''' </summary>
    Private Function OnCanDeactivateMT(ByVal param As String)
        If IsTemplateRegion Then Return False
        If Not m_AppSpace.CanCommandExecute(Commands.WI_Deactivate_Maintain, param) Then Return False
        If Not SelectedMaintains Is Nothing AndAlso SelectedMaintains.Count > 0 Then
            For Each mt In SelectedMaintains
                If Not TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.HasAssignInstances(m_ds, mt("ASSIGN_UID"), mt("PIDX_UID")) AndAlso mt("DEF_INACTIVE") = 0 Then
                    If Not AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Deactivate_Maintain, mt?("PIDX_HID").ToString) Then Return False
                Else
                    Return False
                End If
            Next
            Return True
        End If
        Return False
    End Function
#End Region

#Region "Reactivate"
    ''' <summary>
    ''' Calls ReactivateAssign for every selected node without checking its current state, then
    ''' refreshes once. There is no Try block, so exceptions reach the caller.
    ''' </summary>
    Private Sub OnReactivateMT(ByVal param As String)
        Dim heading = SR.GetResource("TORRANOR.Modules.WI.DialogHeader$REACTIVATE_MT")
        If MsgBox(SR.GetResource("TORRANOR.Modules.WI.MessageText$QUESTION_REACTIVATE_MT"), MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, heading) = MsgBoxResult.Yes Then
            For Each mt In SelectedMaintains
                TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.ReactivateAssign(m_ds, mt("ASSIGN_UID"), mt("PIDX_HID"))
            Next
            QueryMaintainNodes()
        End If
    End Sub
    ''' <summary>
    ''' Mirrors OnCanDeactivateMT, but each node must have DEF_INACTIVE not equal to 0, so only
    ''' inactive, instance-free nodes that pass security enable reactivation.
    ''' </summary>
    Private Function OnCanReactivateMT(ByVal param As String)
        If IsTemplateRegion Then Return False
        If Not m_AppSpace.CanCommandExecute(Commands.WI_Reactivate_Maintain, param) Then Return False
        If Not SelectedMaintains Is Nothing AndAlso SelectedMaintains.Count > 0 Then
            For Each mt In SelectedMaintains
                If Not TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.HasAssignInstances(m_ds, mt("ASSIGN_UID"), mt("PIDX_UID")) AndAlso mt("DEF_INACTIVE") <> 0 Then
                    If Not AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Reactivate_Maintain, mt?("PIDX_HID").ToString) Then Return False
                Else
                    Return False
                End If
            Next
            Return True
        End If
        Return False
    End Function
#End Region


#End Region

End Class
