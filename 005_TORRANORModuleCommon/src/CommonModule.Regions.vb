' Populates Prism regions with views, toolbar buttons and context-menu entries as each region is
' announced to OnRegionAdded, which dispatches on the region name. Views come either straight from
' the Unity container or from the TORRANORRegionManager helpers. Some views are kept in module
' fields: m_ObjectList and m_SchilderListe are created once and moved between regions. Toolbar
' buttons are bound to application-space UICommands, and the module's own DelegateCommands are
' registered into them. Both location selectors feed OnStandortSelectorStandortChanged, which
' refreshes the drawing-reference views and can reload an object tree.
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Imports ATSTypes
Imports TORRANOR.Framework.Core
Imports ISH.Models.Common
Imports ISH.Models.Core
Imports ISH.Wpf.Common
Imports ISHUtils
Imports ISHUtils.DO_Entities
Imports log4net
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity
Imports PlugInLib

Partial Public Class CommonModule
    Implements IModule

    ''' <summary>
    ''' Region names that match no Case are ignored. Any exception thrown by a view, a helper or a
    ''' cast is caught here and shown to the user with the region name in the message. The region
    ''' manager is resolved up front even though only some cases use it.
    ''' </summary>
    Private Sub OnRegionAdded(sender As Object, e As RegionAddedEventArgs)
        Try
            Dim rm As TORRANORRegionManager = m_Container.Resolve(Of TORRANORRegionManager)
            Select Case e.RegionName
                Case "HIDEditor"
                    e.Region.Add(m_Container.Resolve(Of HIDEditor))

                Case "DrawingRef"
                    e.Region.Add(m_Container.Resolve(Of DrawingRef))

                Case "CreationPanel"
                    e.Region.Add(m_Container.Resolve(Of CreationPanel))

                Case "Documents"
                    ' After the DocumentViewer is added, its DataContext is cast to ViewModelBase
                    ' and given the control as View, so the view model can reach its view. A
                    ' DataContext of any other type throws, and the error is reported by the Catch
                    ' below.
                    Dim uc = rm.AddControlToRegionStatic(Of TORRANOR.Framework.Core.DocumentViewer, TORRANOR.Framework.Core.DocumentViewerViewModel)(e, m_AppSpace)
                    DirectCast(uc.DataContext, TORRANOR.Framework.Core.ViewModelBase).View = uc

                Case "ImagePresenter"
                    Dim imgPres = m_Container.Resolve(Of ImagePresenter)
                    ' The presenter receives the event args before it is added to the region, so
                    ' it already knows its region when it is attached.
                    imgPres.Region = e
                    e.Region.Add(imgPres)

                Case "QRPresenter"
                    Dim presenter = m_Container.Resolve(Of QRPresenter)
                    presenter.Region = e
                    e.Region.Add(presenter)

                Case "WI_ATListTab"
                    AddATListTab(e)

                Case "WI_ATListTab_NonStatic"
                    AddATListTabNonStatic(e)

                Case "AT_PosSummary"
                    rm.AddControlToRegionStatic(Of ATPosSummary, ATPosSummaryViewModel)(e, m_AppSpace)

                Case "MatrixAssign"
                    rm.AddControlToRegionStatic(Of MatrixAssign, MatrixAssignViewModel)(e, m_AppSpace)

                Case "ElementHistory"
                    rm.AddControlToRegionStatic(Of ElementHistory, ElementHistoryViewModel)(e, m_AppSpace)

                Case "WI_PMDocTab"
                    AddPMDocTab(e)

                Case "ObjectList"
                    AddObjectList(e)

                Case "SchilderListe"
                    AddSchilderListe(e)

                Case "Verrechnungsliste"
                    AddVerrechnungsListe(e)

                Case "AssignedElementInfoBox"
                    Dim uc As AssignedElementInfoBox = m_Container.Resolve(Of AssignedElementInfoBox)
                    uc.Region = e
                    e.Region.Add(uc)

                Case "UWM_RegEdit"
                    rm.AddControlToRegionStatic(Of UwmReg, UwmRegViewModel)(e, m_AppSpace)

                Case "ALA_AlarmTextView"
                    rm.AddControlToRegionStatic(Of AlarmierungTextView, AlarmierungTextViewViewModel)(e, m_AppSpace)

                ' The object-tree context menu is built from application-space commands.
                ' m_SuccessorMenuItem keeps the entry returned for the successor assignment, and
                ' the create-successor and deactivate entries bind their parameter to
                ' "DeleteElementCommandParameter".
                Case TORRANOR.Framework.Core.Regions.ObjectTreeContextMenu
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand("TORRANOR_ShowCopyElement"))
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand("TORRANOR_ShowPIDXSortOrderDialog"))
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.TORRANOR_ShowAssignHistory))
                    m_SuccessorMenuItem = AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand("TORRANOR_AssignSuccessorElement"))
                    AddButtonToObjectTreeWithParameterBinding(e.Region, m_AppSpace.GetCommand("TORRANOR_CreateSuccessorElement"), "DeleteElementCommandParameter")
                    AddButtonToObjectTreeWithParameterBinding(e.Region, m_AppSpace.GetCommand("TORRANOR_DeactivateElement"), "DeleteElementCommandParameter")
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand("TORRANOR_ChangeType"))

                    ' The same highlight command is added twice, with different captions. The
                    ' second entry also passes "DELETE", the only thing that tells the two entries
                    ' apart.
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.ElementHervorheben), "Daten hervorheben")
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.ElementHervorheben), "Daten hervorhebung löschen", "DELETE")

                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.PrintElementInfoSheet))
                    ' The info-sheet command likewise appears a second time, with the extra
                    ' argument "EMPTY" and its own caption.
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.PrintElementInfoSheet), "Elementdatenblatt drucken (leere Vorlage)", "EMPTY")

                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand("BGH_AcceptElement"), "Element übernehmen")

                ' Every toolbar button still passes the CanCommandExecute check in
                ' AddButtonToMainToolbar. The templates and sync buttons are additionally gated by
                ' IsCommandAviable.
                Case TORRANOR.Framework.Core.Regions.MainToolBar
                    AddTypeToolsButtonToMainToolBar(e.Region)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.IGP_Reports), m_ShowIGPReportsCommand)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.UWM_RegItemsSelector), m_ShowUwmRegItemsSelector)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.CAM_Reports), m_ShowCAM_Reports)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.INV_Reports), m_ShowINV_Reports)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ALLG_Reports), m_ShowALLG_Reports)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.RKVI_Reports), m_ShowRKVI_Reports)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.INV_ImportQRCodeScanData), m_InventoryQRCodeScanDataImportCommand)

                    If (m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_EditTemplates")) Then
                        ' The edit and show template commands both register
                        ' m_EditTemplatesCommand, so either button runs the same handler.
                        AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand("TORRANOR_EditTemplates"), m_EditTemplatesCommand)
                    End If

                    If (m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_ShowTemplates")) Then
                        AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand("TORRANOR_ShowTemplates"), m_EditTemplatesCommand)
                    End If

                    If (m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_SyncMusterliegenschaft")) Then
                        AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand("TORRANOR_SyncMusterliegenschaft"), m_SyncMusterliegenschaft)
                    End If

                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.TORRANOR_SchildTypConfig), m_SchildTypConfig)

                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.Hinweisschilder_Uebernahme), m_SchildSyncCommand)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.BestandnehmerConfig), m_BestandnehmerConfigCommand)

                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.Hinweispfeiler_Report), m_HinweispfeilerReportCommand)

                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ShowMatrixAssign), m_ShowMatrixAssignCommand)

                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ShowWasserdaten), m_ShowWasserdatenCommand)

                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ShowManageTorranorImages), m_ShowManageTorranorImages)

                    ' The manage permission takes precedence: at most one highlight-list button is
                    ' added, and none when neither command is available. Neither call passes a
                    ' DelegateCommand.
                    If (m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ElementHervorhebenListeVerwalten)) Then
                        AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ElementHervorhebenListeVerwalten))
                    ElseIf (m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ElementHervorhebenListeAnzeigen)) Then
                        AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ElementHervorhebenListeAnzeigen))
                    End If

                    ' The representation combo is added after all buttons, so it follows them in
                    ' the region.
                    AddRepresentationSelectToMainToolbar(e.Region)

                Case "ObjectTypeLabel"
                    e.Region.Add(m_Container.Resolve(Of ObjectTypeLabel))

                Case "SpezEditPanel"
                    AddSpezEditPanel(e)

                Case "StandortSelector"
                    AddStandortSelector(e)

                Case "ITDoc_StandortSelector"
                    AddITDocStandortSelector(e)

                Case "AssignHistory"
                    rm.AddControlToRegionStatic(Of AssignHistory, AssignHistoryViewModel)(e, m_AppSpace)

                Case "DataHistory"
                    ' The image is built by parsing a XAML string whose Source is a resource path
                    ' in this module's assembly. The resulting object is assigned to an Image
                    ' variable.
                    Dim img As Controls.Image = XamlReader.Parse("<Image xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" Source=""/TORRANOR.Module.Common;component/Resources/historie.png"" />")
                    AddButtonToRegion(e.Region, m_ShowDataHistory, img, "Datenhistorie")

                Case "SelectInTree"
                    Dim img As Controls.Image = XamlReader.Parse("<Image xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" Source=""/TORRANOR.Module.Common;component/Resources/SelectInTree.png"" />")
                    AddButtonToRegion(e.Region, m_SelectInTree, img, "Im Baum auswählen")

                Case "TypeSelectorPanel"
                    ' These two cases use the non-static AddControlToRegion helper; the others use
                    ' AddControlToRegionStatic.
                    rm.AddControlToRegion(Of TypeSelectorPanel, TypeSelectorPanelViewModel)(e, m_AppSpace)

                Case "Hinweisschilder_Uebernahme"
                    rm.AddControlToRegion(Of Datenuebernahme, DatenuebernahmeViewModel)(e, m_AppSpace)

                Case "Hinweisschilder"
                    rm.AddControlToRegionStatic(Of ucSchilder, SchilderViewModel)(e, m_AppSpace)

                Case "Inventarliste"
                    rm.AddControlToRegionStatic(Of InventarListe, InventarListeViewModel)(e, m_AppSpace)

                Case "Inventurliste"
                    rm.AddControlToRegionStatic(Of InventurListe, InventurListeViewModel)(e, m_AppSpace)

                Case TORRANOR.Framework.Core.Regions.TemplateObjectTreeTabControl
                    AddTypeToolsControlToEditTemplatesRegion(e.Region)

                Case "PictureCarousel"
                    rm.AddControlToRegionStatic(Of PictureCarousel, PictureCarouselViewModel)(e, m_AppSpace)
            End Select
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(CommonModule), "Fehler beim hinzufügen einer Ansicht zur Region " & e.RegionName & ".", ex)
        End Try
    End Sub

    ''' <summary>
    ''' ATListTab Statisch hinzufügen
    ''' </summary>
    Private Sub AddATListTab(e As RegionAddedEventArgs)
        ' The static variant keeps the tab in m_ATListTab. UseAppSpaceRootPath is copied from the
        ' parent's value of the attached property when a logical parent exists; otherwise the
        ' control keeps its own value.
        Dim rm As TORRANORRegionManager = e.Region.RegionManager

        m_ATListTab = rm.AddControlToRegionStatic(Of ATListTab)(e, m_AppSpace)

        Dim parent = LogicalTreeHelper.GetParent(m_ATListTab)

        If parent IsNot Nothing Then
            m_ATListTab.UseAppSpaceRootPath = CBool(parent.GetValue(ATListTab.UseAppSpaceRootPathProperty))
        End If

        ' Bereich is overwritten only when the attached value is non-empty, so an empty attached
        ' Bereich leaves the control's existing value in place.
        If m_ATListTab IsNot Nothing Then
            If TORRANOR.Framework.Core.AttachedProperties.GetBereich(m_ATListTab) <> String.Empty Then
                m_ATListTab.Bereich = TORRANOR.Framework.Core.AttachedProperties.GetBereich(m_ATListTab)
            End If
        End If

    End Sub

    ''' <summary>
    ''' ATListTab NonStatisch hinzufügen
    ''' </summary>
    Private Sub AddATListTabNonStatic(e As RegionAddedEventArgs)
        Dim rm As TORRANORRegionManager = e.Region.RegionManager

        ' Unlike the static variant, the control is not stored in a field. Bereich is assigned
        ' only when there is a parent, and then even when the attached value is empty.
        Dim uc As ATListTab = rm.AddControlToRegion(Of ATListTab)(e, m_AppSpace)

        Dim parent = LogicalTreeHelper.GetParent(uc)

        If parent IsNot Nothing Then
            uc.UseAppSpaceRootPath = CBool(parent.GetValue(ATListTab.UseAppSpaceRootPathProperty))
            uc.Bereich = TORRANOR.Framework.Core.AttachedProperties.GetBereich(uc)
        End If

    End Sub

    Private Sub AddStandortSelector(e As RegionAddedEventArgs)
        Try
            ' The region manager must be a TORRANORRegionManager, or the CType throws into the
            ' Catch below. AssignType and BindingPath are taken from the hosting parent's attached
            ' values.
            Dim standortSelector As TORRANOR.Framework.Core.UI.TORRANORStandortSelector = CType(e.Region.RegionManager, TORRANORRegionManager).AddControlToRegion(Of TORRANOR.Framework.Core.UI.TORRANORStandortSelector)(e, m_AppSpace)
            Dim parent = LogicalTreeHelper.GetParent(standortSelector)
            If parent IsNot Nothing Then
                standortSelector.AssignType = DirectCast(parent.GetValue(TORRANOR.Framework.Core.UI.TORRANORStandortSelector.AssignTypeProperty), Guid)
                standortSelector.BindingPath = CStr(parent.GetValue(TORRANOR.Framework.Core.UI.TORRANORStandortSelector.BindingPathProperty))
            End If
            ' Removing before adding ensures the handler is subscribed once, even if this selector
            ' instance passes through here again.
            RemoveHandler standortSelector.StandortChanged, AddressOf Me.OnStandortSelectorStandortChanged
            AddHandler standortSelector.StandortChanged, AddressOf Me.OnStandortSelectorStandortChanged
        Catch ex As Exception
            ' Failures here are only logged, whereas OnRegionAdded shows its errors to the user.
            ISH.LogHandler.LogError(GetType(CommonModule), "Fehler beim Hinzugügen der Standortauswahl.", ex)
        End Try
    End Sub

    Private Sub AddITDocStandortSelector(e As RegionAddedEventArgs)
        Try
            ' The same steps as AddStandortSelector, applied to the ITDoc selector type. Both
            ' selectors share one change handler.
            Dim standortSelector As TORRANOR.Framework.Core.UI.ITDocStandortSelector = CType(e.Region.RegionManager, TORRANORRegionManager).AddControlToRegion(Of TORRANOR.Framework.Core.UI.ITDocStandortSelector)(e, m_AppSpace)
            Dim parent = LogicalTreeHelper.GetParent(standortSelector)
            If parent IsNot Nothing Then
                ' The values are read through TORRANORStandortSelector's properties, so the parent must
                ' set those for this selector type too.
                standortSelector.AssignType = DirectCast(parent.GetValue(TORRANOR.Framework.Core.UI.TORRANORStandortSelector.AssignTypeProperty), Guid)
                standortSelector.BindingPath = CStr(parent.GetValue(TORRANOR.Framework.Core.UI.TORRANORStandortSelector.BindingPathProperty))
            End If
            RemoveHandler standortSelector.StandortChanged, AddressOf Me.OnStandortSelectorStandortChanged
            AddHandler standortSelector.StandortChanged, AddressOf Me.OnStandortSelectorStandortChanged
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(CommonModule), "Fehler beim Hinzufügen der Standortauswahl.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after a location change. First, every region named "DrawingRef" has its first view's
    ''' view model refresh its references; that view is expected to be a DrawingRef whose
    ''' DataContext is a DrawingRefViewModel.
    ''' </summary>
    Private Sub OnStandortSelectorStandortChanged()

        For Each reg As Microsoft.Practices.Prism.Regions.IRegion In m_Regionmanager.Regions
            ' A framework RegionAddedEventArgs is wrapped around each region only to obtain its
            ' RegionName for the comparison.
            If New TORRANOR.Framework.Core.RegionAddedEventArgs(reg).RegionName = "DrawingRef" Then
                CType(CType(reg.Views(0), DrawingRef).DataContext, DrawingRefViewModel).UpdateRefs()
            End If
        Next

        ' The tree is reloaded only for a PIDXViewEntry whose OriginalHID is non-empty and differs
        ' from its current HID. For example, OriginalHID "A" with HID "B" triggers a reload; equal
        ' values or an empty OriginalHID do nothing.
        If TypeOf m_ElementHandler.SelectedElement Is TORRANOR.Framework.Core.PIDXViewEntry Then
            Dim entry As TORRANOR.Framework.Core.PIDXViewEntry = m_ElementHandler.SelectedElement

            If entry.OriginalHID <> String.Empty AndAlso CType(entry.OriginalHID, TORRANOR.Framework.Core.HID) <> entry.HID Then
                ' The search covers object trees registered for this app space, matching a tree
                ' whose selected node's element GUID equals the selected element's GUID, compared
                ' case-insensitively.
                Dim treeList = From ObjectTree As TORRANOR.Framework.Core.UI.ObjectTree In TORRANOR.Framework.Core.UI.ObjectTree.Instances(m_AppSpace).Values _
                    Where (ObjectTree.ViewModel.SelectedNode IsNot Nothing AndAlso ObjectTree.ViewModel.SelectedNode.PIDXElement.GUID.ToLower() = m_ElementHandler.SelectedElement.GUID.ToLower)

                Dim trees As List(Of TORRANOR.Framework.Core.UI.ObjectTree) = (From ObjectTree In treeList Select ObjectTree).ToList

                ' Only the first matching tree is reloaded; its reload command is executed with no
                ' parameter.
                If trees.Count > 0 Then
                    trees(0).ViewModel.CommandReloadElements.Execute(Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The button is added only if the command exists and CanExecute(Nothing) is true at this
    ''' moment. A command that becomes executable later does not add the button afterwards.
    ''' </summary>
    Private Sub AddButtonToRegion(region As IRegion, command As DelegateCommand(Of Object), Content As Object, Tooltip As Object)

        If command IsNot Nothing AndAlso command.CanExecute(Nothing) Then
            Dim btn As New Controls.Button
            btn.Command = command
            btn.Content = Content
            btn.ToolTip = Tooltip

            region.Add(btn)
        End If
    End Sub

    ''' <summary>
    ''' This overload is for buttons that only need the application command, with no module handler
    ''' to register.
    ''' </summary>
    Private Sub AddButtonToMainToolbar(region As IRegion, cmd As TORRANOR.Framework.Core.UICommand)
        AddButtonToMainToolbar(region, cmd, Nothing)
    End Sub

    ''' <summary>
    ''' The button shows the UICommand's Text and is added only when the app space reports the
    ''' command as executable. The module's DelegateCommand is registered at most once, thanks to
    ''' the Contains check, so a region announced repeatedly does not attach the handler twice.
    ''' </summary>
    Private Sub AddButtonToMainToolbar(region As IRegion, cmd As TORRANOR.Framework.Core.UICommand, command As DelegateCommand(Of Object))
        If cmd IsNot Nothing AndAlso m_AppSpace.CanCommandExecute(cmd.Id, Nothing) Then
            Dim btn As New Controls.Button
            btn.Command = cmd
            btn.Content = cmd.Text
            If command IsNot Nothing AndAlso Not cmd.RegisteredCommands.Contains(command) Then
                cmd.RegisterCommand(command)
            End If
            region.Add(btn)
        End If
    End Sub

    ''' <summary>
    ''' Adds a caption label followed by the combo and returns the combo so the caller can bind it.
    ''' Items and selection are not set here. The paths default to "VALUE" and "DISPLAY".
    ''' </summary>
    Private Function AddComboBoxToMainToolbar(region As IRegion, dataContext As Object, displayText As String, Optional valuePath As String = "VALUE", Optional displayPath As String = "DISPLAY") As Controls.ComboBox

        Dim label As New Controls.Label() With {.Content = displayText}
        Dim combo As New Controls.ComboBox() With {.DataContext = dataContext, .SelectedValuePath = valuePath, .DisplayMemberPath = displayPath}

        region.Add(label)
        region.Add(combo)
        Return combo
    End Function

    Private Sub AddRepresentationSelectToMainToolbar(region As IRegion)
        ' A new RepresentationComboViewModel is created on each call and serves as the combo's
        ' DataContext, using UID as the value and NAME as the display text.
        Dim viewmodel As New RepresentationComboViewModel(m_AppSpace, m_EventAggregator, m_ds)
        Dim combo = AddComboBoxToMainToolbar(region, viewmodel, "Symboldarstellung:", "UID", "NAME")
        ' Both bindings are TwoWay against the view model: ItemSource supplies the items, and
        ' SelectedRepresentationID carries the chosen UID in both directions.
        combo.SetBinding(Controls.ComboBox.ItemsSourceProperty, New Binding() With {.Path = New PropertyPath("ItemSource"), .Mode = BindingMode.TwoWay})
        combo.SetBinding(Controls.Primitives.Selector.SelectedValueProperty, New Binding() With {.Path = New PropertyPath("SelectedRepresentationID"), .Mode = BindingMode.TwoWay})
    End Sub

    Private Sub AddSpezEditPanel(e As RegionAddedEventArgs)
        Dim rm As TORRANORRegionManager = e.Region.RegionManager

        ' The panel is kept in m_SpezEditPanel. A view model is resolved only when the returned
        ' panel has none, so an existing one is never replaced.
        m_SpezEditPanel = rm.AddControlToRegionStatic(Of TORRANOR.Framework.Core.SpezEditingPanel)(e, m_AppSpace)
        If m_SpezEditPanel.ViewModel Is Nothing Then
            m_SpezEditPanel.ViewModel = TORRANORRegionManager.ResolveViewModel(Of SpezEditingPanelViewModel)(e, m_AppSpace)
        End If
    End Sub

    ''' <summary>
    ''' Dokumententab statisch
    ''' </summary>
    Private Sub AddPMDocTab(e As RegionAddedEventArgs)
        Dim rm As TORRANORRegionManager = e.Region.RegionManager

        ' The tab is kept in m_PMDocTab.
        m_PMDocTab = rm.AddControlToRegionStatic(Of PMDocTab)(e, m_AppSpace)

    End Sub

    ''' <summary>
    ''' One ObjectList instance, with its view model, is created lazily and reused for every region
    ''' of this name. A WPF element can have only one logical parent, so the control is first
    ''' detached from where it was.
    ''' </summary>
    Private Sub AddObjectList(e As RegionAddedEventArgs)
        If m_ObjectList Is Nothing Then
            m_ObjectList = m_Container.Resolve(Of TORRANOR.Framework.Core.ObjectList)()
            m_ObjectList.ViewModel = m_Container.Resolve(Of TORRANOR.Framework.Core.ObjectListViewModel)
        End If
        Dim parent = LogicalTreeHelper.GetParent(m_ObjectList)
        ' If the list is already in this region it is removed first, so adding it again does not
        ' fail on a duplicate view.
        If e.Region.Views.Contains(m_ObjectList) Then e.Region.Remove(m_ObjectList)
        If parent Is Nothing Then
            ' OK
            e.Region.Add(m_ObjectList)
        ElseIf TypeOf parent Is Controls.TabItem Then
            ' Altes Tab bereinigen, wenn noch vorhanden
            CType(parent, Controls.TabItem).Content = Nothing

            ' Clearing the old TabItem's Content frees the control from its previous host before
            ' it is added to the new region.
            e.Region.Add(m_ObjectList)
        Else
            ' Any host other than a TabItem is not handled. The exception reaches the Catch in
            ' OnRegionAdded and is shown there.
            Throw New Exception("Parent type unknown - " & parent.GetType.FullName)
        End If
    End Sub

    ''' <summary>
    ''' The same lazy single-instance and re-parenting steps as AddObjectList, applied to the sign
    ''' list (ucSchilderListe) and its view model.
    ''' </summary>
    Private Sub AddSchilderListe(e As RegionAddedEventArgs)
        If m_SchilderListe Is Nothing Then
            m_SchilderListe = m_Container.Resolve(Of ucSchilderListe)()
            m_SchilderListe.ViewModel = m_Container.Resolve(Of ucSchilderListeViewModel)
        End If
        Dim parent = LogicalTreeHelper.GetParent(m_SchilderListe)
        ' As with the object list, removing the control from this region first avoids adding the
        ' same view twice.
        If e.Region.Views.Contains(m_SchilderListe) Then e.Region.Remove(m_SchilderListe)
        If parent Is Nothing Then
            ' OK
            e.Region.Add(m_SchilderListe)
        ElseIf TypeOf parent Is Controls.TabItem Then
            ' Altes Tab bereinigen, wenn noch vorhanden
            CType(parent, Controls.TabItem).Content = Nothing

            e.Region.Add(m_SchilderListe)
        Else
            ' A parent that is neither absent nor a TabItem is reported through OnRegionAdded's
            ' error handling.
            Throw New Exception("Parent type unknown - " & parent.GetType.FullName)
        End If
    End Sub

End Class
