' Implements the module's command handlers for the selected element and the current element list.
' They open dialogs, change an element's type in the database, manage data highlights, react to
' alarm-point open events and accept BGH elements against the template tree. Most handlers catch
' their own exceptions and report them through LogHandler.ShowError; LoadDataHighlightInfos only
' logs. Two window fields, m_TemplateWindow and m_ElementeHervorhebenListeVerwaltenDialog, are set
' when their window opens and reset to Nothing by their Closed handlers. OnBGHAcceptElement relies
' on OnEditTempaltes to create m_TemplateWindow with a TemplateObjectTree as content before it
' reads that tree's view model.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Xaml
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.DataHighlightInfo
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.UI
Imports TORRANOR.[Module].Common.DataHighlight
Imports ISH
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.WPF.Common
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity

Partial Public Class CommonModule
    Implements IModule

    ''' <summary>State of an element taken over from BGH and not yet accepted.</summary>
    Private Const ELEMENT_STATE_NEW As PIDXEntryState = PIDXEntryState.BGH

#Region "ShowTypeEdit"

    ''' <summary>
    ''' Opens the element template editor modally, resolved from m_Container, and ignores the dialog
    ''' result.
    ''' </summary>
    Private Sub OnShowTypeEdit(ByVal param As Object)
        Try
            Dim Dialog = FDialog.CreateDialog(Of TypeEditPanel, TypeEditPanelViewModel)("Elementvorlagen...", m_Container, False)

            Dialog.ShowDialog()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim laden der Elementvorlagen.", ex)
        End Try
    End Sub

#End Region

#Region "ShowAssignHistory"
    Private Sub OnShowAssignHistory(ByVal param As Object)
        Try
            ' Resolves from the app space's Unity container rather than m_Container, so the view
            ' model is built with that app space's registrations.
            Dim Dialog = FDialog.CreateDialog(Of AssignHistory, AssignHistoryViewModel)("Zuweisungshistorie", m_AppSpace.UnityContainer, True)
            Dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            Dialog.Width = 750
            Dialog.Height = 290
            Dialog.ShowDialog()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim laden der Zuweisungshistorie", ex)
        End Try
    End Sub
#End Region

#Region "ShowDataHistory"
    Private Sub OnShowDataHistory(ByVal param As Object)
        Try
            ' The Using block disposes the dialog after it has been closed, once ShowDialog has
            ' returned.
            Using Dialog = FDialog.CreateDialog(Of DataHistory, DataHistoryViewModel)("Datenhistorie", m_AppSpace.UnityContainer, True)
                Dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                Dialog.Width = 750
                Dialog.Height = 290
                Dialog.ShowDialog()
                Dialog.Close()
            End Using
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim laden der Datenhistorie", ex)
        End Try
    End Sub
#End Region

#Region "SelectInTree"
    Private Sub OnSelectInTree(ByVal param As Object)
        ' Without a selected element there is nothing to locate, so the command silently does
        ' nothing.
        If m_SelectedElement Is Nothing Then Exit Sub

        ' The parameter carries the HID as text, the GUID and the entry itself, so the tree
        ' command can match by any of them.
        Dim myParam = New SingleEntryCommandParameter(m_SelectedElement.HID.ToString(), m_SelectedElement.GUID, m_SelectedElement)
        ' The tree command is looked up by name only on first use and then cached in
        ' m_SelectInTreeCommand.
        If m_SelectInTreeCommand Is Nothing Then m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
        m_SelectInTreeCommand.Execute(myParam)
    End Sub
#End Region

#Region "ÄnderungElementtyp"
    ''' <summary>
    ''' Always enabled; whether the chosen type is usable is checked inside OnChangeType.
    ''' </summary>
    Private Function OnCanChangeType(ByVal param As SingleEntryCommandParameter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' After a confirmation and the type dialog, moves the element's detail row from the old type's
    ''' table to the new one, rewrites TYPE_UID in PIDX and reloads every object tree of this app
    ''' space. Nothing is written unless the user confirms and picks a type different from the
    ''' current one.
    ''' </summary>
    Private Sub OnChangeType(ByVal param As SingleEntryCommandParameter)
        Try
            If MsgBox("Sind Sie sicher das Sie die Art der Elementvorlage ändern wollen?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, "Elementvorlage ändern...") = MsgBoxResult.Yes Then

                Dim Dialog = FDialog.CreateDialog(Of ChangeElementType)("Elementvorlage ändern...", m_Container)
                If Dialog.ShowDialog() Then

                    Dim NewType As ObjectType = CType(Dialog.UIPart, ChangeElementType).SelectedType
                    ' Picking no type, or the element's current type, shows the "not valid"
                    ' message and changes nothing.
                    If Not NewType Is Nothing AndAlso Not m_SelectedElement.TypeId = NewType.TypeId Then

                        Dim OldType As ObjectType = m_AppSpace.ObjectTypes(m_SelectedElement.TypeId)

                        ' The old detail row is deleted only when the old type has a table and the
                        ' new type uses a different one. With old table "A" and new table "A", the
                        ' row stays and only PIDX is updated. With an empty old table name and new
                        ' table "B", nothing is deleted and a row is inserted into B.
                        If Not OldType.TableName = String.Empty AndAlso Not NewType.TableName = OldType.TableName Then
                            ' The table name is concatenated into the SQL because identifiers
                            ' cannot be passed as parameters; only the UID is parameterised.
                            m_ds.ExcecuteNonQuery("DELETE FROM ISH_TORRANOR." & OldType.TableName & " WHERE UID=@uid", m_ds.GetNewParameter("@uid", m_SelectedElement.GUID))
                        End If

                        'Update elementdata
                        If Not NewType.TableName = String.Empty AndAlso Not NewType.TableName = OldType.TableName Then
                            Dim myParas = New List(Of System.Data.Common.DbParameter)
                            myParas.Add(m_ds.GetNewParameter("@uid", New Guid(m_SelectedElement.GUID)))
                            myParas.Add(m_ds.GetNewParameter("@hid", m_SelectedElement.HID.ToString()))
                            ' The new detail row gets only UID and HID; the columns of the deleted
                            ' old row are not carried over.
                            m_ds.ExcecuteNonQuery("insert into ish_torranor." & NewType.TableName & " (UID,HID) Values (@uid,@hid)", myParas.ToArray)
                        End If

                        'update PIDX data
                        m_ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.PIDX SET TYPE_UID=@typeid WHERE UID=@uid", m_ds.GetNewParameter("@typeid", NewType.TypeId), m_ds.GetNewParameter("@uid", New Guid(m_SelectedElement.GUID)))

                        'Reload Efolder
                        For Each ot In ObjectTree.Instances(m_AppSpace).Values
                            ' Each object tree registered for this app space reloads its elements
                            ' so it shows the new type.
                            ot.ViewModel.CommandReloadElements.Execute(Nothing)
                        Next
                    Else
                        MsgBox("Die gewähle Elementvorlage ist nicht gültig.", MsgBoxStyle.Information)
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Ändern der Elementvorlage.", ex)
        End Try

    End Sub

#End Region

#Region "ShowMatrixAssign"

    Private Function OnCanShowMatrixAssign(ByVal param As Object) As Boolean
        ' The command is available only when the security provider grants ShowMatrixAssign.
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ShowMatrixAssign)
    End Function

    Private Sub OnShowMatrixAssign(ByVal param As Object)
        Try
            Dim Dialog = FDialog.CreateDialog(Of MatrixAssign, MatrixAssignViewModel)("Zuweisungsmatrix", m_Container, True)

            ' Show, not ShowDialog, so the matrix window is modeless and the handler returns
            ' immediately.
            Dialog.Show()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Laden der Zuweisungsmatrix", ex)
        End Try
    End Sub

#End Region

#Region "ShowWasserdaten"

    Private Function OnCanShowWasserdaten(ByVal param As Object) As Boolean
        ' Available only when the security provider grants ShowWasserdaten.
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ShowWasserdaten)
    End Function

    Private Sub OnShowWasserdaten(ByVal param As Object)
        Try
            Dim Dialog = FDialog.CreateDialog(Of Wasserdaten, WasserdatenViewModel)("Wasserdaten", m_Container, True)
            Dialog.Show()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Laden der Wasserdaten", ex)
        End Try
    End Sub

#End Region

#Region "Hervorhebungen"

#Region "Hervorhebung ELVO"

    ''' <summary>
    ''' Loads all stored highlight infos and adds to this app space's provider list only those the
    ''' user may see, setting their edit flags. The manage-list right adds every info with name and
    ''' groups editable. The manage-own right adds infos created by the current user with only the
    ''' name editable. Otherwise an info is added read-only if the user belongs to one of its
    ''' groups. Errors are only logged, not shown.
    ''' </summary>
    Private Sub LoadDataHighlightInfos()
        Try
            Dim tmp As List(Of DataHighlightInfo) = DBLayerDataHighlight.SelectDataHighlightInfos(m_ds, m_AppSpace)
            Dim CurrentUserID = PlugInManager.Instance.SecurityProvider.CurrentUser.ID

            For Each Info In tmp

                If m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ElementHervorhebenListeVerwalten) Then
                    ElementHighlightDataProvider.Infos(m_AppSpace.Id).Add(Info)
                    Info.IsNameEnabled = True
                    Info.IsAssignedGroupsEnabled = True

                ElseIf m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ElementHervorhebenEigeneVerwalten) AndAlso Info.CRUid = CurrentUserID Then
                    ElementHighlightDataProvider.Infos(m_AppSpace.Id).Add(Info)
                    Info.IsNameEnabled = True
                    Info.IsAssignedGroupsEnabled = False

                Else
                    'Existiert die Gruppe
                    Dim GIDs = Info.AssignedGroups.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    For Each gid In GIDs
                        ' Exit For after the first matching group adds the info only once, even
                        ' when the user is in several of its groups. A non-numeric group ID makes
                        ' CInt throw, which ends the whole loading in the catch.
                        If m_AppSpace.SecurityProvider.IsUserInGroup(CInt(gid)) Then
                            ElementHighlightDataProvider.Infos(m_AppSpace.Id).Add(Info)
                            Info.IsNameEnabled = False
                            Info.IsAssignedGroupsEnabled = False

                            Exit For
                        End If
                    Next

                End If

            Next
        Catch ex As Exception
            LogHandler.LogError(GetType(CommonModule), "Error while loading Datahighlightinfos.", ex)
        End Try
    End Sub


    Private Function OnCanElementHervorheben(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A parameter of "DELETE" removes the temporary highlight infos and republishes. Any other
    ''' value opens the options dialog for the entries in m_Entries. Appending "" turns a Nothing
    ''' parameter into an empty string, so it takes the dialog branch.
    ''' </summary>
    Private Sub OnElementHervorheben(ByVal param As Object)
        Try
            If param & "" = "DELETE" Then
                ElementHighlightDataProvider.RemoveTemporaryInfos(m_AppSpace.Id)
                ElementHighlightDataProvider.PublishInfos(m_AppSpace, m_ds, True)
            Else
                Dim Dialog = FDialog.CreateDialog(Of DataHighlightOptions)("Daten hervorheben...", m_Container, True)
                Dialog.Width = 430
                Dialog.Height = 230
                Dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen

                Dim HighlightOptions As DataHighlightOptions = Dialog.UIPart
                Dim info As DataHighlightInfo = HighlightOptions.Info
                ' HIDs and type IDs are added pairwise, so index i of both lists describes the
                ' same entry of m_Entries.
                For Each Entry In m_Entries
                    info.ElementHIDs.Add(Entry.HID.ToString)
                    info.ElementTypes.Add(Entry.TypeId.ToString)
                Next

                Dim CurrentUserID = PlugInManager.Instance.SecurityProvider.CurrentUser.ID

                ' The edit flags are set before the dialog is shown. When neither right applies,
                ' the flags keep whatever values the info already had.
                If m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ElementHervorhebenListeVerwalten) Then
                    info.IsNameEnabled = True
                    info.IsAssignedGroupsEnabled = True

                ElseIf m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ElementHervorhebenEigeneVerwalten) AndAlso info.CRUid = CurrentUserID Then
                    info.IsNameEnabled = True
                    info.IsAssignedGroupsEnabled = False
                End If

                ' Only on OK is the info read back from the dialog, added to this app space's list
                ' and published; cancelling adds nothing.
                If Dialog.ShowDialog() Then
                    info = HighlightOptions.Info
                    ElementHighlightDataProvider.Infos(m_AppSpace.Id).Add(info)

                    ElementHighlightDataProvider.PublishInfos(m_AppSpace, m_ds, True)
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Hervorheben", ex)
        End Try
    End Sub

#End Region

#Region "Hervorhebung VSB"

    Private Function OnCanElementHervorhebenVersorgungsbereich(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OnElementHervorhebenVersorgungsbereich(ByVal param As Object)

    End Sub

#End Region

#Region "Hervorhebung Liste verwalten"

    Private Function OnCanElementHervorhebenListeVerwalten(ByVal param As Object) As Boolean
        ' Enabled only while no list dialog is open, which keeps a single instance of it.
        Return (m_ElementeHervorhebenListeVerwaltenDialog Is Nothing)
    End Function

    Private Sub OnElementHervorhebenListeVerwalten(ByVal param As Object)
        Try
            m_ElementeHervorhebenListeVerwaltenDialog = FDialog.CreateDialog(Of DataHighlightList, DataHighlightListViewModel)("Elemente hervorheben Liste Verwalten...", m_AppSpace.UnityContainer, True)
            m_ElementeHervorhebenListeVerwaltenDialog.Width = 700
            m_ElementeHervorhebenListeVerwaltenDialog.Height = 300
            ' The Closed handler clears the field so the command can be enabled again.
            AddHandler m_ElementeHervorhebenListeVerwaltenDialog.Closed, AddressOf m_ElementeHervorhebenListeVerwaltenDialog_Closed
            m_ElementeHervorhebenListeVerwaltenDialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
            m_ElementeHervorhebenListeVerwaltenDialog.Show()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Hervorheben Liste Verwalten", ex)
        End Try
    End Sub

    Private Sub m_ElementeHervorhebenListeVerwaltenDialog_Closed(ByVal sender As Object, ByVal e As EventArgs)
        m_ElementeHervorhebenListeVerwaltenDialog = Nothing
        ' Makes bound controls query OnCanElementHervorhebenListeVerwalten again, which now
        ' returns True.
        m_ElementHervorhebenListeVerwaltenCommand.RaiseCanExecuteChanged()
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Finds the element for an alarm point and shows it: selects it in the object tree, publishes
    ''' OpenDrawingRefEvent and optional annotation settings, and hands the alarm text to the single
    ''' selected graphic object. If no assigned element matches, it can create one under a
    ''' configured parent from a configured template.
    ''' </summary>
    Private Sub OnOpenAlarmPointEvent(e As AlarmPointOpenEventArgs)
        Try
            ' Matches a HID equal to HIDPart or ending in "-" plus HIDPart. With "P12", "A-B-P12"
            ' and "P12" match, but "A-BP12" does not. A % or _ inside HIDPart acts as a LIKE
            ' wildcard.
            Dim dt As DataTable = m_ds.RunQuery("SELECT HID FROM ISH_TORRANOR.PIDX WHERE HID like '%-' + @hidpart or HID=@hidpart", m_ds.GetNewParameter("@hidpart", e.HIDPart))

            Dim elementHid As String = Nothing
            For Each row As DataRow In dt.Rows
                ' The first returned row whose HID is assigned to the current user wins;
                ' unassigned matches are ignored.
                If m_AppSpace.SecurityProvider.IsHidAssigned(New HID(row("HID").ToString)) Then
                    elementHid = row("HID").ToString
                    Exit For
                End If
            Next

            ' elementHid stays Nothing when no row qualifies, and in VB Nothing <> String.Empty is
            ' False, so that case takes the creation branch.
            If elementHid <> String.Empty Then
                Dim SelectInObjectTree As UICommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
                If Not SelectInObjectTree Is Nothing Then

                    Dim pidx As PIDXEntry = DataElements.SelectElement(m_ds, New HID(elementHid), "")
                    SelectInObjectTree.Execute(New SingleEntryCommandParameter(pidx.HID.ToString(), pidx.GUID, pidx))
                End If

                m_EventAggregator.GetEvent(Of OpenDrawingRefEvent).Publish(New OpenDrawingRefEventArgs(elementHid))

                ' The graph selection is read after OpenDrawingRefEvent has been published. The
                ' alarm text is passed on only when exactly one object is selected.
                If ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects.Count = 1 Then
                    Dim myprops As New Dictionary(Of String, ISH.PropertyValue)
                    ' The property is named after the app space plus "_Meldung" and carries
                    ' e.AlarmText as a System.String value.
                    Dim myprop As New ISH.PropertyValue(m_AppSpace.Name + "_Meldung", e.AlarmText, "Meldung", m_AppSpace.Name, "", "System.String")
                    myprops.Add(myprop.Name, myprop)

                    Dim gr As ISHGBase = CType(ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects(0), ISHGBase)
                    ISH.PlugInLib.PlugInManager.Instance.PublishInformation("GarlaRen.DRARALIODataCollector", m_AppSpace.Name, gr.Name, myprops)
                End If

                ' An empty setting leaves the annotation schema and its on/off state unchanged.
                Dim str As String = ISH.PropertyService.Get("RKVView.RemoteOpenPlan.AnnoSchemaName")
                If str <> String.Empty Then
                    ISH.SessionService.Set("Annotate_SetSelectedSchema", str)
                    ISH.SessionService.Set("Annotate_SetAnnotateOnOff", "True")
                End If

                Global.ISH.PlugInLib.PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "FLMan", Nothing, Nothing)
                Global.ISH.PlugInLib.PlugInManager.Instance.PublishInformation("Beschriften", "FLMan", Nothing, Nothing)
            Else
                ' Automatic creation is offered only when both the template type UID and the
                ' parent HID are configured.
                Dim TempleateType As String = ISH.PropertyService.Get("RKVView.RemoteOpenPlan.AutoCreateElement_TemplateTypeUID")
                Dim ParentHID As String = ISH.PropertyService.Get("RKVView.RemoteOpenPlan.AutoCreateElement_ParentHID")
                If TempleateType <> String.Empty AndAlso ParentHID <> String.Empty Then
                    If MsgBox("Die Meldung ist nocht nicht vorhanden, wollen Sie diese automatisch erstellen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Meldung erstellen...") = MsgBoxResult.Yes Then
                        Dim Template As ObjectType = Nothing
                        Dim ParentElement As PIDXEntry = Nothing

                        ' A malformed template UID makes New Guid throw; the outer catch then
                        ' shows the error message.
                        If m_AppSpace.ObjectTypes.ContainsKey(New Guid(TempleateType)) Then
                            Template = m_AppSpace.ObjectTypes(New Guid(TempleateType))
                        End If

                        ParentElement = DataElements.SelectElement(m_ds, New HID(ParentHID), "")

                        If Not Template Is Nothing AndAlso Not ParentElement Is Nothing Then

                            ' The new HID is the parent HID combined with HIDPart. The insert uses
                            ' the event's HIDPart, AlarmText and Dpnr, the template's type ID and
                            ' table name, and the current user's UID.
                            Dim NewHID As String = HID.Combine(ParentHID, e.HIDPart)
                            DataElements.InsertElement(m_ds, NewHID, Template.TypeId, e.HIDPart, e.AlarmText, String.Empty, e.Dpnr, 1, Template.TableName, m_AppSpace.SecurityProvider.UID)

                            Dim SelectInObjectTree As UICommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
                            If Not SelectInObjectTree Is Nothing Then

                                ' The element is read back from the database so the tree command
                                ' receives the stored entry with its GUID.
                                Dim pidx As PIDXEntry = DataElements.SelectElement(m_ds, New HID(NewHID), "")
                                SelectInObjectTree.Execute(New SingleEntryCommandParameter(pidx.HID.ToString(), pidx.GUID, pidx))
                            End If

                        Else
                            MsgBox("Bitte prüfen Sie die Konfiguration, die Elementvorlage oder das Zielelement wurde nicht gefunden.", MsgBoxStyle.Exclamation, "Meldung erstellen...")
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim behandeln des Alarmpunkt anzeigen Ereignisses.", ex)
        End Try
    End Sub

#Region "EditTempaltes"

    ''' <summary>
    ''' Keeps a single template window. The first call builds it with its own region manager, copies
    ''' the main view's scale, sizes it from the first open Windows Forms form and makes that form
    ''' its owner. Later calls only bring the existing window forward.
    ''' </summary>
    Private Sub OnEditTempaltes(ByVal param As Object)
        Try

            If m_TemplateWindow Is Nothing Then
                m_TemplateWindow = New Window
                Dim m_appSpacePresenter = m_AppSpace.UnityContainer.Resolve(Of AppSpacePresenter)()

                m_TemplateWindow.Title = "Vorlagen verwalten..."
                m_TemplateWindow.Content = New TemplateObjectTree()

                Dim TempManger As New TORRANORRegionManager(m_AppSpace, True)
                TORRANORRegionManager.SetRegionManager(m_TemplateWindow, TempManger)

                m_TemplateWindow.Topmost = False
                m_TemplateWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner

                Dim c As Control = m_appSpacePresenter.View
                ' Only a ScaleTransform is copied. CloneCurrentValue gives the template window its
                ' own instance, so changing one window's zoom does not affect the other.
                If TypeOf c.LayoutTransform Is ScaleTransform Then
                    Dim t As ScaleTransform = c.LayoutTransform

                    m_TemplateWindow.Content.LayoutTransform = t.CloneCurrentValue()
                End If

                ' The size is relative to the first open form: a 1600 by 900 form gives a 960 by
                ' 630 window.
                m_TemplateWindow.Width = (System.Windows.Forms.Application.OpenForms(0).Width) * 0.6
                m_TemplateWindow.Height = System.Windows.Forms.Application.OpenForms(0).Height * 0.7
                ' Lets the modeless WPF window receive keyboard input while the message loop is
                ' run by Windows Forms.
                ElementHost.EnableModelessKeyboardInterop(m_TemplateWindow)

                Dim wih = New WindowInteropHelper(m_TemplateWindow)
                ' Owning it by the form's handle keeps the window above that form and minimises it
                ' with it.
                wih.Owner = System.Windows.Forms.Application.OpenForms(0).Handle

                m_TemplateWindow.Show()
                ' The Closed handler clears m_TemplateWindow, so the next call builds a fresh
                ' window.
                AddHandler m_TemplateWindow.Closed, AddressOf OnTemplateWindowClosed
            Else
                If m_TemplateWindow.WindowState = WindowState.Minimized Then m_TemplateWindow.WindowState = WindowState.Normal
                m_TemplateWindow.Show()

                m_TemplateWindow.Activate()
                ' Setting Topmost to True and straight back to False brings the window to the
                ' front without leaving it always on top.
                m_TemplateWindow.Topmost = True
                m_TemplateWindow.Topmost = False
                m_TemplateWindow.Focus()
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim laden der Vorlagenbearbeitung.", ex)
        End Try
    End Sub

    Private Sub OnTemplateWindowClosed(sender As Object, e As EventArgs)
        m_TemplateWindow = Nothing
    End Sub

    ''' <summary>
    ''' Only for an element still in BGH state. Opens the template window, tags it "BGH" and selects
    ''' the template referenced by the topmost BGH ancestor. It then collects that template and the
    ''' templates matched by the BGH descendants into a new-elements root node whose HIDs are
    ''' calculated for the target parent.
    ''' </summary>
    Private Sub OnBGHAcceptElement(param As Object)
        Try
            If m_SelectedElement.State = ELEMENT_STATE_NEW Then
                OnEditTempaltes(param)
                m_TemplateWindow.Tag = "BGH"

                Dim tvm As TemplateObjectTreeViewModel = CType(CType(m_TemplateWindow.Content, TemplateObjectTree).DataContext, TemplateObjectTreeViewModel)

                Dim pidx As PIDXEntry = m_SelectedElement
                ' Walks up while the parent is also in BGH state. For Root (accepted) → A (BGH) →
                ' B (BGH), starting from B, pidx ends at A.
                While pidx.Parent.State = ELEMENT_STATE_NEW
                    pidx = pidx.Parent
                End While
                ' REF_TEMPLATE_UID of that row is used as a HID string to look up the source
                ' template.
                Dim SourceTemplateHID As String = DataElements.SelectFullElement(m_ds, pidx)("REF_TEMPLATE_UID").ToString()

                Dim SourceTemplate As PIDXEntry = DataElements.SelectElement(m_ds, SourceTemplateHID, String.Empty)
                tvm.SelectNodeInTree(SourceTemplate)

                Dim SelectedEntries As New Dictionary(Of Guid, PIDXEntry)

                ' Without a selected tree node nothing is collected and no new-elements root is
                ' built.
                If Not tvm.SelectedNode Is Nothing Then
                    Dim selectedNode As PIDXNode = tvm.SelectedNode

                    SelectedEntries.Add(New Guid(selectedNode.PIDXElement.GUID), selectedNode.PIDXElement)

                    AddSubNodesToList(pidx, selectedNode.PIDXElement, SelectedEntries)

                    ' The root hangs under the template's parent and targets pidx.Parent, the
                    ' first ancestor not in BGH state.
                    tvm.NewElementsRootNode = New NewElementTreeNode(m_ds, selectedNode.PIDXElement.Parent, pidx.Parent, SelectedEntries, m_AppSpace)
                    tvm.NewElementsRootNode.CalculateHIDs(m_ds)
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim laden der Vorlagenbearbeitung.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pairs BGH children of parent with template children of TemplateParent recursively, keying
    ''' collected templates by GUID. Both sides reload their children first. A child is matched to
    ''' the template child whose HID equals its REF_TEMPLATE_UID. Children without a match, and
    ''' their subtrees, are skipped.
    ''' </summary>
    Private Sub AddSubNodesToList(ByVal parent As PIDXEntry, ByVal TemplateParent As PIDXEntry, ByVal selectedEntries As Dictionary(Of Guid, PIDXEntry))

        Dim Added As Boolean = True

        parent.LoadChildren(m_ds, m_AppSpace, True)
        TemplateParent.LoadChildren(m_ds, m_AppSpace, True)

        For Each child As PIDXEntry In parent.Children.Values
            If selectedEntries.ContainsKey(New Guid(child.GUID)) Then
                Exit For
            End If
        Next

        For Each child As PIDXEntry In parent.Children.Values
            If Added AndAlso child.State = ELEMENT_STATE_NEW Then

                Dim SourceTemplateHID As String = DataElements.SelectFullElement(m_ds, child)("REF_TEMPLATE_UID").ToString()

                Dim TemplateElement As PIDXEntry = (From TemplateChild As PIDXEntry In TemplateParent.Children.Values
                                                   Where TemplateChild.HID.ToString = SourceTemplateHID
                                                   ).FirstOrDefault

                If Not TemplateElement Is Nothing Then
                    'Added on existiert das element schon?
                    Dim templateGuid As New Guid(TemplateElement.GUID)
                    ' A template already collected is not added twice; its Amount goes up by one.
                    ' Two BGH siblings built from template T therefore give T once, with its
                    ' Amount raised by one.
                    If selectedEntries.ContainsKey(templateGuid) Then
                        selectedEntries(templateGuid).Amount += 1
                    Else
                        selectedEntries.Add(templateGuid, TemplateElement)
                    End If

                    ' Descends into the matched pair, so grandchildren are matched against the
                    ' template's own children.
                    AddSubNodesToList(child, TemplateElement, selectedEntries)
                End If
            End If
        Next

    End Sub

#End Region


#Region "Optionen"

#End Region

End Class
