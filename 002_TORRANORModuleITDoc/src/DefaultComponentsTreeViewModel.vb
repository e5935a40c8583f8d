' Opens and manages a copy dialog when an element is dropped onto the default components tree.
' OnDropCallback resolves the dropped node to its full entry and selects it through the
' "TORRANOR_SelectInObjectTree" command. It then shows the FCopyElement form and, if the drop
' supplied a "ParentNode", selects that parent the same way. It also records the selected node of
' every ObjectTree in the application space. When the form closes, OnCopyFormClosed puts those
' selections back, reloads and expands each tree, and releases the form and the stored selections.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Section
Imports TD2DLL.Objects
Imports TD2DLL.Constants
Imports TORRANOR.Framework.DynamicTreeLib
Imports TORRANOR.Framework.Core.Menus
Imports Microsoft.Practices.Unity
Imports SI.Util
Imports TORRANOR.Framework
Imports TORRANOR.Framework.Core.Settings
Imports TORRANOR.WebService.Autorisierung
Imports TORRANOR.Framework.Core.Dialogs
Imports TORRANOR.Framework.ElementListLib
Imports System.ComponentModel


Imports TORRANOR.WebService.Objekt

Imports CommonUIControls
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc

Imports ISH.BLL
Imports TORRANOR.WebService.Autorisierung.AutorisierungWS
Imports ISH.PlugIn
Imports TORRANOR.Framework.Core.ModuleLayers
Imports TORRANOR.Framework.Core.UI
Imports System.Collections.Generic
Imports Microsoft.Practices.Prism.ViewModel
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports ISH.Wpf.Controls
Imports System.Windows.Threading
Imports TD2DLL.IO

''' <summary>
''' Wraps a container-resolved tree view model and adds the drag-and-drop copy workflow on top of
''' it.
''' </summary>
Public Class DefaultComponentsTreeViewModel
    Inherits ViewModelBase

    Private m_TreeViewModel As DefaultComponentsObjectViewTreeViewModel

    Public Property TreeViewModel As DefaultComponentsObjectViewTreeViewModel
        Get
            Return Me.m_TreeViewModel
        End Get
        Set(value As DefaultComponentsObjectViewTreeViewModel)
            m_TreeViewModel = value
            ' Raising the notification lets the view rebind when the inner tree model is replaced.
            Me.OnPropertyChanged("TreeViewModel")
        End Set
    End Property

    ''' <summary>
    ''' Passes straight through to the inner tree model, so it depends on the constructor having
    ''' already assigned TreeViewModel.
    ''' </summary>
    Public Property ViewName As String
        Get
            Return TreeViewModel.ViewName
        End Get
        Set(value As String)
            TreeViewModel.ViewName = value
        End Set
    End Property

    Public Sub New(container As Unity.IUnityContainer, appSpace As ApplicationSpace, eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        Me.TreeViewModel = container.Resolve(Of DefaultComponentsObjectViewTreeViewModel)()
    End Sub

    Private m_CopyForm As FCopyElement
    Private m_TreeSelectedNodes As Dictionary(Of ObjectTree, PIDXNode)

    Public Sub OnDropCallback(DropData As TORRANORDropEventData)
        Try
            ' Only the first dragged item is used; its UID is resolved to the full PIDXEntry
            ' before being passed on.
            Dim draggedEntry As PIDXEntry = DataElements.SelectElement(Me.m_ds, DirectCast(DropData.Data(0), PIDXNode).UID, "")

            Dim copyParameter As SingleEntryCommandParameter = New SingleEntryCommandParameter(draggedEntry.HID.ToString(), draggedEntry.GUID, draggedEntry)

            Dim copyCommand As UICommand = Nothing
            If copyCommand Is Nothing Then
                copyCommand = Me.m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
            End If
            copyCommand.Execute(copyParameter)


            Me.m_CopyForm = m_Container.Resolve(Of FCopyElement)()


            ' OK stays disabled while the selection commands run and is enabled again once the
            ' parent has been selected and the close handler is attached.
            Me.m_CopyForm.cmdOK.IsEnabled = False

            ' Lets the modeless WPF window receive keyboard input while it is hosted in a Windows
            ' Forms message loop.
            System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(Me.m_CopyForm)

            Me.m_CopyForm.Show()

            ' The parent is selected only when the drop event supplied a non-null "ParentNode"
            ' target, so it overrides the dragged element's selection.
            If DropData.DropTargets.ContainsKey("ParentNode") AndAlso DropData.DropTargets("ParentNode") IsNot Nothing Then

                Dim parentNode As PIDXNode = DirectCast(DropData.DropTargets("ParentNode"), PIDXNode)

                copyParameter = New SingleEntryCommandParameter(parentNode.HID, parentNode.PIDXElement.GUID, parentNode.PIDXElement)

                copyCommand.Execute(copyParameter)

            End If

            AddHandler Me.m_CopyForm.Closed, AddressOf Me.OnCopyFormClosed

            Me.m_CopyForm.cmdOK.IsEnabled = True

            ' Snapshot of each tree's current selection, taken after the dialog is open, so it can
            ' be restored once the dialog closes.
            Me.m_TreeSelectedNodes = New Dictionary(Of ObjectTree, PIDXNode)()

            For Each tree As ObjectTree In ObjectTree.Instances(Me.m_AppSpace).Values
                Me.m_TreeSelectedNodes.Add(tree, tree.ViewModel.SelectedNode)
            Next

        Catch ex As Exception
            ' Any failure is logged and shown to the user, and the method returns without a
            ' snapshot.
            ISH.LogHandler.ShowError(GetType(TORRANOR.Framework.Core.ObjectList), "Fehler beim öffnen des kopierdialoges.", ex)
            Return
        End Try
    End Sub

    Private Sub OnCopyFormClosed(sender As Object, e As EventArgs)
        For Each tree As ObjectTree In ObjectTree.Instances(Me.m_AppSpace).Values


            ' Every tree registered now must also be in the snapshot, because the dictionary
            ' indexer throws for a missing key.
            tree.ViewModel.SelectedNode = Me.m_TreeSelectedNodes(tree)

            ' The reload command is cast to DelegateCommand(Of Object) so that it can be executed
            ' directly with no parameter.
            DirectCast(tree.ViewModel.CommandReloadElements, DelegateCommand(Of Object)).Execute(Nothing)

            tree.ViewModel.SelectedNode.IsExpanded = True
        Next
        Me.m_TreeSelectedNodes.Clear()
        Me.m_TreeSelectedNodes = Nothing
        ' Detaching the handler and clearing both fields releases the form so the next drop starts
        ' from a clean state.
        RemoveHandler Me.m_CopyForm.Closed, AddressOf Me.OnCopyFormClosed
        Me.m_CopyForm = Nothing
    End Sub
End Class

''' <summary>
''' Adds nothing beyond forwarding its constructor, which gives the container a separate type to
''' resolve for this view.
''' </summary>
Public Class DefaultComponentsObjectViewTreeViewModel
    Inherits ObjectViewTreeViewModel

    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace, treeData As ISH.Wpf.Controls.VTreeView.TreeData, ev As Microsoft.Practices.Prism.Events.IEventAggregator, container As Unity.IUnityContainer)
        MyBase.New(ds, appSpace, treeData, ev, container)

    End Sub
End Class
