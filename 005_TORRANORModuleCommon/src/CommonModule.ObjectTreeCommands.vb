' Places views into Prism regions, builds object-tree menu items gated by the security provider,
' and runs element lifecycle commands: copy, create or assign a successor, deactivate, set sort
' order and edit type templates. OnCommandExecuted reacts to edit and view commands by storing the
' selected element, rebuilding the successor submenu and filling each known region. Copying and
' successor creation share m_CopyForm: while it is non-null both CanExecute checks return false,
' and the Closed handlers reset it. State changes are written through DataElements, published on
' the event aggregator, and then every object tree of the current app space is reloaded.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.Interfaces
Imports TORRANOR.Framework.Core.UI
Imports ISH
Imports ISH.ISHCollections
Imports ISH.ISHObjectProxy
Imports ISH.Schinder
Imports ISH.Wpf.Common.Behaviour
Imports log4net
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity
Imports MahApps.Metro.Controls
Imports ObjectTree
Imports ISH.Wpf.Common
Imports ISH.Wpf.Common.Common
Imports ISH.Wpf.Common.Extensions
Imports ISH.Wpf.Common.Themes
Imports ISH.Wpf.Controls
Imports ISH.Wpf.Controls.Behaviours.ToolbarOverflow
Imports MahApps.Metro

Partial Public Class CommonModule
	''' <summary>
	''' Lazily creates one Verrechnungsliste view with its view model and reuses it for every
	''' region. A WPF element can have only one logical parent, so the view is first detached from
	''' any hosting TabItem before it is added. Any other kind of parent makes the method throw.
	''' </summary>
	Private Sub AddVerrechnungsListe(e As RegionAddedEventArgs)
		If m_Verrechnungsliste Is Nothing Then
			m_Verrechnungsliste = m_Container.Resolve(Of ucVerrechnungsliste)()
			m_Verrechnungsliste.ViewModel = m_Container.Resolve(Of VerrechnungslisteViewModel)()
		End If
		Dim parent As DependencyObject = LogicalTreeHelper.GetParent(m_Verrechnungsliste)
		' Removing the view from this region first keeps it from being added to the same region
		' twice.
		If e.Region.Views.Contains(m_Verrechnungsliste) Then e.Region.Remove(m_Verrechnungsliste)
		If parent Is Nothing Then
			e.Region.Add(m_Verrechnungsliste)
		ElseIf TypeOf (parent) Is TabItem Then
			With CType(parent, TabItem)
				' Clearing the tab's Content releases the view's logical parent so another region
				' can host it.
				.Content = Nothing
			End With
            e.Region.Add(m_Verrechnungsliste)
        Else
			Throw New Exception("Parent type unknown - " & parent.GetType.FullName)
		End If
	End Sub

	Private Sub OnCommandExecuted(e As CommandExecutedEventArgs)
		' Selects each tab whose attached name matches the command name, ignoring case; for
		' example, a tab tagged "torranor_object_edit" matches the command "TORRANOR_Object_Edit".
		For Each element In AttachedProperties.ObjectList
			If e.Command.Name.ToLower = element.Value.ToLower Then
				If TypeOf (element.Key) Is TabItem Then
					Dim tab = CType(element.Key, TabItem)
					' Only tabs whose region manager belongs to this module's app space are
					' selected, so tabs in other app spaces keep their selection.
					If CType(TORRANORRegionManager.FindRegionManager(tab), TORRANORRegionManager).AppSpace Is m_AppSpace Then
						tab.IsSelected = True
					End If
				End If
			End If
		Next

		' Unlike the tab match above, this Select Case compares command names with case.
		Select Case e.Command.Name
			Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
				' The parameter must be a SingleEntryCommandParameter. m_SelectedElement is set
				' before AddSuccessorElementsMenuItems runs, because that method builds its list
				' from it.
				m_SelectedElement = CType(e.Param, SingleEntryCommandParameter).PIDXEntry
				m_ElementHandler.OnSelectedElementChanged(CType(e.Param, SingleEntryCommandParameter).PIDXEntry)
				' Each region is dispatched by name, either to a module helper or to the static
				' add of a view/view-model pair on the resolved region manager; regions with any
				' other name are left untouched.
				Dim regionmanager As TORRANORRegionManager = m_Container.Resolve(Of TORRANORRegionManager)()
				AddSuccessorElementsMenuItems()

				For Each region In m_Regionmanager.Regions
					Dim regionArgs As New RegionAddedEventArgs(region)
					Select Case regionArgs.RegionName
						Case "WI_ATListTab"
							Me.AddATListTab(regionArgs)
						Case "WI_ATListTab_NonStatic"
							Me.AddATListTabNonStatic(regionArgs)
						Case "WI_PMDocTab"
							Me.AddPMDocTab(regionArgs)
						Case "SpezEditPanel"
							Me.AddSpezEditPanel(regionArgs)
						Case "UWM_RegEdit"
							regionmanager.AddControlToRegionStatic(Of UwmReg, UwmRegViewModel)(regionArgs, m_AppSpace)
						Case "ALA_AlarmTextView"
							regionmanager.AddControlToRegionStatic(Of AlarmierungTextView, AlarmierungTextViewViewModel)(regionArgs, m_AppSpace)
						Case "StandortSelector"
							Me.AddStandortSelector(regionArgs)
						Case "ITDoc_StandortSelector"
							Me.AddITDocStandortSelector(regionArgs)
						Case "AssignHistory"
							regionmanager.AddControlToRegionStatic(Of AssignHistory, AssignHistoryViewModel)(regionArgs, m_AppSpace)
						Case "AT_PosSummary"
							regionmanager.AddControlToRegionStatic(Of ATPosSummary, ATPosSummaryViewModel)(regionArgs, m_AppSpace)
						Case "ElementHistory"
							regionmanager.AddControlToRegionStatic(Of ElementHistory, ElementHistoryViewModel)(regionArgs, m_AppSpace)
						Case "Hinweisschilder"
							regionmanager.AddControlToRegionStatic(Of ucSchilder, SchilderViewModel)(regionArgs, m_AppSpace)
						Case "Documents"
							regionmanager.AddControlToRegionStatic(Of Framework.Core.DocumentViewer, DocumentViewerViewModel)(regionArgs, m_AppSpace)
						Case "PictureCarousel"
							regionmanager.AddControlToRegionStatic(Of PictureCarousel, PictureCarouselViewModel)(regionArgs, m_AppSpace)
					End Select
				Next
				' Lets bound controls re-query the highlight command now that the selection has
				' changed.
				m_ElementHervorhebenCommand.RaiseCanExecuteChanged()
		End Select
	End Sub

	''' <summary>
	''' Refreshes CanExecute on the module's commands. An exception stops the calls after it and is
	''' only logged, never shown to the user.
	''' </summary>
	Private Sub RaiseCanExecuteChanged()
		Try
			m_CopyElementCommand.RaiseCanExecuteChanged()
			m_ShowIGPReportsCommand.RaiseCanExecuteChanged()
			m_ShowPIDXSortOderDialog.RaiseCanExecuteChanged()
			m_ShowCAM_Reports.RaiseCanExecuteChanged()
			m_ShowINV_Reports.RaiseCanExecuteChanged()
			m_ShowALLG_Reports.RaiseCanExecuteChanged()
			m_ShowUwmRegItemsSelector.RaiseCanExecuteChanged()
			m_ShowAssignHistory.RaiseCanExecuteChanged()
			Me.m_CreateSuccessorElementCommand.RaiseCanExecuteChanged()
			Me.m_AssignSuccessorElementCommand.RaiseCanExecuteChanged()
			Me.m_DeactivateElementCommand.RaiseCanExecuteChanged()

			m_ChangeTypeCommand.RaiseCanExecuteChanged()
			m_SchildTypConfig.RaiseCanExecuteChanged()
		Catch ex As Exception
			LogHandler.LogError(GetType(CommonModule), "Error in RaiseCanExecuteChanged", ex)
		End Try
	End Sub

	''' <summary>
	''' Adds a menu item only if the security provider allows the command id. It returns the item,
	''' or Nothing when access is denied or an error is logged.
	''' </summary>
	Private Function AddButtonToObjectTree(region As IRegion, cmd As UICommand) As MenuItem
		Try
			If m_AppSpace.SecurityProvider.IsCommandAviable(cmd.Id) Then
				Dim MenuItem As New MenuItem()
				MenuItem.Command = cmd
				MenuItem.Header = cmd.Text

				If TypeOf (region) Is SortableRegion Then
					' In a SortableRegion the item is inserted at index 1 rather than appended, so
					' the entry at index 0 stays first. Each later insert lands above the ones
					' added before it.
					CType(region, SortableRegion).ViewsList.InnerList.Insert(1, MenuItem)

				Else
					region.Add(MenuItem)
				End If
				Return MenuItem
			End If
		Catch ex As Exception
			LogHandler.LogError(GetType(CommonModule), "AddButtonToObjectTree", ex)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Works like the overload above, but uses a caller-supplied header and a fixed string
	''' CommandParameter.
	''' </summary>
	Private Function AddButtonToObjectTree(region As IRegion, cmd As UICommand, text As String, param As String) As MenuItem
		Try
			If m_AppSpace.SecurityProvider.IsCommandAviable(cmd.Id) Then
				Dim MenuItem As New MenuItem()
				MenuItem.Command = cmd
				MenuItem.Header = text
				MenuItem.CommandParameter = param

				If TypeOf (region) Is SortableRegion Then
					CType(region, SortableRegion).ViewsList.InnerList.Insert(1, MenuItem)

				Else
					region.Add(MenuItem)
				End If

				Return MenuItem
			End If

		Catch ex As Exception
			LogHandler.LogError(GetType(CommonModule), "AddButtonToObjectTree", ex)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' The CommandParameter comes from a binding on the path ParamName, resolved against the menu
	''' item's DataContext. Nothing is returned.
	''' </summary>
	Private Sub AddButtonToObjectTreeWithParameterBinding(region As IRegion, cmd As UICommand, ByVal ParamName As String)
		Try
			If m_AppSpace.SecurityProvider.IsCommandAviable(cmd.Id) Then
				Dim MenuItem As New MenuItem()
				MenuItem.SetBinding(MenuItem.CommandParameterProperty, ParamName)
				MenuItem.Command = cmd
				MenuItem.Header = cmd.Text

				If TypeOf (region) Is SortableRegion Then
					CType(region, SortableRegion).ViewsList.InnerList.Insert(1, MenuItem)

				Else
					region.Add(MenuItem)
				End If
			End If

		Catch ex As Exception
			LogHandler.LogError(GetType(CommonModule), "AddButtonToObjectTree", ex)
		End Try
	End Sub

	''' <summary>
	''' This overload makes no security check and accepts any ICommand.
	''' </summary>
	Private Sub AddButtonToObjectTree(region As IRegion, cmd As System.Windows.Input.ICommand, text As String)
		Try
			Dim MenuItem As New MenuItem()
			MenuItem.Command = cmd
			MenuItem.Header = text

			If TypeOf (region) Is SortableRegion Then
				CType(region, SortableRegion).ViewsList.InnerList.Insert(1, MenuItem)

			Else
				region.Add(MenuItem)
			End If

		Catch ex As Exception
			LogHandler.LogError(GetType(CommonModule), "AddButtonToObjectTree", ex)
		End Try
	End Sub

	Private Sub OnAttachImageClicked(sender As Object, e As RoutedEventArgs)
	End Sub

	Private Sub OnCopyElement(param As Object)
		Try
            m_CopyForm = m_Container.Resolve(Of FCopyElement)()
            ' Lets the modeless WPF window receive keyboard input when it is opened from a Windows
            ' Forms message loop.
            ElementHost.EnableModelessKeyboardInterop(m_CopyForm)
			m_CopyForm.Show()
            AddHandler m_CopyForm.Closed, AddressOf OnCopyFormClosed
		Catch ex As Exception
			LogHandler.ShowError(GetType(CommonModule), "Fehler beim öffnen des kopierdialoges.", ex)
		End Try
	End Sub

	''' <summary>
	''' Permits only one copy or successor dialog at a time; OnCopyFormClosed clears the field
	''' again.
	''' </summary>
	Private Function OnCanCopyElement() As Boolean
		Return m_CopyForm Is Nothing
	End Function

	Private Sub OnCopyFormClosed(sender As Object, e As EventArgs)
		m_CopyForm = Nothing
	End Sub

	Private Sub OnCreateSuccessorElement(param As List(Of SingleEntryCommandParameter))
		Try
			' Answering No leaves everything unchanged; the deactivation itself only happens
			' later, if the dialog reports success.
			If MsgBox("Wollen Sie für das Element wirklich ein Nachfolgeelement anlegen?" & vbCrLf &
						   "Dadurch werden das Element und alle darunter liegenden Elemente" & vbCrLf &
						   "deaktiviert.", vbQuestion Or vbCritical Or vbYesNo, "Element deaktivieren...") = MsgBoxResult.No Then Exit Sub


            m_CopyForm = m_Container.Resolve(Of FCopyElement)()
			' A successor takes over its predecessor's documents by default, so this checkbox
			' starts checked.
			m_CopyForm.chkCopyDocuments.IsChecked = True
			ElementHost.EnableModelessKeyboardInterop(m_CopyForm)
			m_CopyForm.Title = "Nachfolgeelement anlegen"
			m_CopyForm.Show()
			AddHandler m_CopyForm.Closed, AddressOf OnCreateSuccessorFormClosed

			'Eigentlich müsste auch das Quellobjekt in der Objektverwaltung markiert werden.
			'Allerdings habe ich noch keine Möglichkeit gefunden, das Objekt zu markieren,
			'welches er nachher zwar hervorhebt, jedoch nicht selektiert und damit im Deatliereiter
			'auch keine Details anzeigt, obwohl diese Meldung erfolgt.
			If m_SelectedElement.Parent IsNot Nothing Then

				' Builds the tree selection parameter from the parent's HID, GUID and entry. The
				' select command is looked up once and then cached.
				Dim parentParam = New SingleEntryCommandParameter((m_SelectedElement.Parent.HID.ToString()), m_SelectedElement.Parent.GUID, m_SelectedElement.Parent)

				If m_SelectInTreeCommand Is Nothing Then
					m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
				End If

				m_SelectInTreeCommand.Execute(parentParam)

			End If
		Catch ex As Exception
			LogHandler.ShowError(GetType(CommonModule), "Fehler beim öffnen des kopierdialoges.", ex)
		End Try
	End Sub

	Private Function OnCanCreateSuccessorElement() As Boolean
		Return m_CopyForm Is Nothing
	End Function

	''' <summary>
	''' Only a successful dialog result triggers the changes. The source is deactivated and linked
	''' to the new HID, its assignments are copied, it is reread by HID, both events are published
	''' and all trees reload. m_CopyForm is cleared in either case so the commands become available
	''' again.
	''' </summary>
	Private Sub OnCreateSuccessorFormClosed(sender As Object, e As EventArgs)
		If m_CopyForm.Result Then
			DataElements.DeactivateElement(m_ds, m_CopyForm.SourceHID.ToString(), m_CopyForm.NewHID.ToString(), m_AppSpace.SecurityProvider.UID)
			DataElements.CopyAssigns(m_ds, m_CopyForm.SourceHID.ToString(), m_CopyForm.NewHID.ToString())
			Dim deactivatedElement As PIDXEntry = DataElements.SelectElement(m_ds, m_CopyForm.SourceHID, "")
			Dim stateArgs As New ElementStateChangedEventArgs(deactivatedElement, PIDXEntryState.Inactive)
			m_EventAggregator.GetEvent(Of ElementStateChangedEvent).Publish(stateArgs)

			Dim successorArgs As New SuccessorCreatedEventArgs(m_CopyForm.SourceHID.ToString(), m_CopyForm.NewHID.ToString())
			m_EventAggregator.GetEvent(Of SuccessorCreatedEvent).Publish(successorArgs)

            For Each Element In ObjectTree.Instances(m_AppSpace).Values
				Element.ViewModel.CommandReloadElements.Execute(Nothing)
			Next

		End If
		m_CopyForm = Nothing
	End Sub

	''' <summary>
	''' Rebuilds the successor submenu from the selected element's siblings whose state is None,
	''' leaving out the element itself. For example, if a parent has A (selected), B (None) and C
	''' (Inactive), only B is listed.
	''' </summary>
	Private Sub AddSuccessorElementsMenuItems()
		Try
			If m_SuccessorMenuItem IsNot Nothing Then
				m_SuccessorMenuItem.Items.Clear()
				If m_SelectedElement IsNot Nothing AndAlso m_SelectedElement.Parent IsNot Nothing Then
					For Each Element In m_SelectedElement.parent.Children.Values
						If Element IsNot m_SelectedElement AndAlso Element.State = PIDXEntryState.None Then
							Dim MenuItem As New MenuItem()
							MenuItem.Header = Element.Name
							MenuItem.Command = m_AssignSuccessorElementCommand
							MenuItem.CommandParameter = New SingleEntryCommandParameter((Element.HID.ToString()), Element.GUID, Element)
							' The 16x16 icon is set only when the object type is known and has an
							' image; otherwise the item has no icon.
							If m_AppSpace.ObjectTypes.ContainsKey(Element.TypeId) Then
								If m_AppSpace.ObjectTypes(Element.TypeId).Image IsNot Nothing Then
									Dim Image As New Controls.Image
									Image.Source = m_AppSpace.ObjectTypes(Element.TypeId).Image.Image.Image
									Image.Width = 16
									Image.Height = 16
									MenuItem.Icon = Image
								End If
							End If
							m_SuccessorMenuItem.Items.Add(MenuItem)
						End If
					Next
				End If
			End If
		Catch ex As Exception
			LogHandler.ShowError(GetType(CommonModule), "Fehler beim anzeigen der Nachfolgeelemente.", ex)
		End Try
	End Sub

	''' <summary>
	''' Makes the chosen sibling the successor by deactivating the selected element, linked to the
	''' sibling's HID. The element is then reread by GUID, its new state is published and the trees
	''' are reloaded. Unlike the create path, no SuccessorCreatedEvent is published here.
	''' </summary>
	Private Sub OnAssignSuccessorElement(param As SingleEntryCommandParameter)
		If MsgBox("Wollen Sie dieses Element wirklich als Nachfolgeelement zuweisen?" & vbCrLf &
						   "Dadurch werden das Vorgängerelement und alle darunter liegenden Elemente deaktiviert und deren Wartungen abgebrochen.", vbQuestion Or vbCritical Or vbYesNo, "Element deaktivieren...") = MsgBoxResult.No Then Exit Sub
		DataElements.DeactivateElement(m_ds, m_SelectedElement.HID.ToString(), param.HID.ToString(), m_AppSpace.SecurityProvider.UID)
		Dim deactivatedElement As PIDXEntry = DataElements.SelectElement(m_ds, m_SelectedElement.GUID, "")
		Dim stateArgs As New ElementStateChangedEventArgs(deactivatedElement, PIDXEntryState.Inactive)
		m_EventAggregator.GetEvent(Of ElementStateChangedEvent).Publish(stateArgs)
		For Each Element In ObjectTree.Instances(m_AppSpace).Values
			Element.ViewModel.CommandReloadElements.Execute(Nothing)
		Next
	End Sub

	Private Sub cmnuAssign_OnClick(sender As Object, e As RoutedEventArgs)

	End Sub

	Private Sub OnDeactivateElement(param As List(Of SingleEntryCommandParameter))
		Try
			If MsgBox("Wollen Sie das Element wirklich deaktivieren?", vbQuestion Or vbCritical Or vbYesNo, "Element deaktivieren...") = MsgBoxResult.No Then Exit Sub
			' The event carries m_SelectedElement itself rather than a freshly reread entry.
			DataElements.UpdateElementState(m_ds, m_SelectedElement.GUID, PIDXEntryState.Inactive, m_AppSpace.SecurityProvider.UID)
			Dim stateArgs As New ElementStateChangedEventArgs(m_SelectedElement, PIDXEntryState.Inactive)
			m_EventAggregator.GetEvent(Of ElementStateChangedEvent).Publish(stateArgs)
            For Each Element In ObjectTree.Instances(m_AppSpace).Values
				Element.ViewModel.CommandReloadElements.Execute(Nothing)
			Next

		Catch ex As Exception
			LogHandler.ShowError(GetType(CommonModule), "Fehler beim Deaktivieren des Elements." & vbCrLf & ex.Message, ex)
		End Try
	End Sub

	''' <summary>
	''' A PIDXTemplateEntry passed in the parameter takes precedence as the sort target; otherwise
	''' the current selection is used.
	''' </summary>
	Private Sub OnShowPIDXSortOrderDialog(param As SingleEntryCommandParameter)
		Try
			Dim Window As FDialog = FDialog.CreateDialog(Of PIDXSortOrder)("Sortierung festlegen...", m_Container, False)
			Window.UIPart.ViewModel = m_Container.Resolve(Of PIDXSortOrderViewModel)()
			If param IsNot Nothing AndAlso TypeOf (param.PIDXEntry) Is PIDXTemplateEntry Then
				CType(Window.UIPart.ViewModel, PIDXSortOrderViewModel).SelectedElement = param.PIDXEntry

			Else
				CType(Window.UIPart.ViewModel, PIDXSortOrderViewModel).SelectedElement = m_SelectedElement
			End If

			Window.ShowDialog()
		Catch ex As Exception
			LogHandler.ShowError(GetType(CommonModule), "Fehler beim festlegen der Sortierung.", ex)
		End Try
	End Sub

	''' <summary>
	''' Permission is checked against the specific element's HID. Without a parameter the command is
	''' disabled.
	''' </summary>
	Private Function OnCanShowPIDXSortOrderDialog(param As SingleEntryCommandParameter) As Boolean
		If param IsNot Nothing Then
			Dim cmd As UICommand = m_AppSpace.GetCommand("TORRANOR_ShowPIDXSortOrderDialog")
			Return m_AppSpace.SecurityProvider.IsCommandAviable(cmd.Id, param.HID.ToString())
		End If
		Return False
	End Function

	''' <summary>
	''' The toolbar button is added only when the type-edit command is allowed, and it gets its own
	''' DelegateCommand bound to OnShowTypeEdit.
	''' </summary>
	Private Sub AddTypeToolsButtonToMainToolBar(region As IRegion)
		Try
			Dim cmd As UICommand = m_AppSpace.GetCommand("TORRANOR_ShowTypeEdit")
			If m_AppSpace.SecurityProvider.IsCommandAviable(cmd.Id) Then
				Dim ShowTypeEditCommand As New DelegateCommand(Of Object)(AddressOf OnShowTypeEdit)
				Dim typeEditButton As New Button With {.Content = "Elementvorlagen", .Command = ShowTypeEditCommand}
				region.Add(typeEditButton)
			End If
		Catch ex As Exception
			LogHandler.ShowError(GetType(CommonModule), "Fehler beim hinzufügen der Funktionen für die Elementvorlagenbearbeitung.", ex)
		End Try

	End Sub

	''' <summary>
	''' Adds a template-editing tab under the region name "Elementvorlagen", but only when the
	''' type-edit command is allowed.
	''' </summary>
	Private Sub AddTypeToolsControlToEditTemplatesRegion(region As IRegion)
		Try
			Dim cmd As UICommand = m_AppSpace.GetCommand("TORRANOR_ShowTypeEdit")
			If m_AppSpace.SecurityProvider.IsCommandAviable(cmd.Id) Then
				Dim tab As New TabItem With {.Header = "Elementvorlagen"}
				Dim panel As TypeEditPanel = m_Container.Resolve(Of TypeEditPanel)()
				panel.DataContext = m_Container.Resolve(Of TypeEditPanelViewModel)()
				tab.Content = panel
				panel.VerticalAlignment = Windows.VerticalAlignment.Stretch
				panel.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
				' NaN width and height mean automatic sizing, so together with Stretch the panel
				' fills the tab.
				panel.Width = Double.NaN
				panel.Height = Double.NaN
				ControlsHelper.SetHeaderFontSize(tab, 20)

				region.Add(tab, "Elementvorlagen")
			End If
		Catch ex As Exception
			LogHandler.ShowError(GetType(CommonModule), "Fehler beim hinzufügen der Funktionen für die Elementvorlagenbearbeitung.", ex)
		End Try
	End Sub


End Class
