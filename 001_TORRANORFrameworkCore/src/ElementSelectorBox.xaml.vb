' Shows a data element in a text box with buttons to pick, clear or jump to it, keyed by the
' bindable ElementUid and ElementHID properties. On load it takes a data source and container from
' the nearest region manager, or else from the active project. It then hooks value-changed
' notifications so that a change to either key property re-runs EvalElement. EvalElement looks up
' the entry, fills the text and tooltip and raises ElementChanged. The select button opens a tree
' dialog preselected from the current element or from SelectRkvIdElement, and writes the chosen
' node back either into the bound source or into the property itself; Unloaded removes the hooks
' again.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Practices.Unity
Imports ISH.Data.Interfaces
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports ISH.LogHandler
Imports TORRANOR.RKVView.BLL

Public Class ElementSelectorBox

  ''' <summary>
  ''' Carries the raw UID and HID property values as they stand after evaluation, which may be
  ''' Nothing or DBNull when no element is set.
  ''' </summary>
  Public Delegate Sub ElementChangedEventHandler(elementUid As Object, elementHid As Object)
  Public Event ElementChanged As ElementChangedEventHandler

  ''' <summary>
  ''' Set in the Loaded handler and used by every lookup; m_Container is handed to the selection
  ''' dialog so it resolves the same data source.
  ''' </summary>
  Dim m_ds As ISHDataSource
  Dim m_Container As Unity.IUnityContainer

  ''' <summary>
  ''' Defaults to DBNull.Value while the other properties default to Nothing, so every reader tests
  ''' for both.
  ''' </summary>
  Public Shared ElementUidProperty As DependencyProperty =
            DependencyProperty.Register("ElementUid", GetType(Object), GetType(ElementSelectorBox), New PropertyMetadata(DBNull.Value))

  Public Property ElementUid As Object
    Get
      Return GetValue(ElementUidProperty)
    End Get
    Set(value As Object)
      SetValue(ElementUidProperty, value)
    End Set
  End Property

  Public Shared ElementHIDProperty As DependencyProperty =
            DependencyProperty.Register("ElementHID", GetType(Object), GetType(ElementSelectorBox))

  Public Property ElementHID As Object
    Get
      Return GetValue(ElementHIDProperty)
    End Get
    Set(value As Object)
      SetValue(ElementHIDProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Optional RKV-ID string used only to preselect a fallback tree node in the selection dialog
  ''' when no current element resolves.
  ''' </summary>
  Public Shared SelectRkvIdElementProperty As DependencyProperty =
            DependencyProperty.Register("SelectRkvIdElement", GetType(Object), GetType(ElementSelectorBox))

  Public Property SelectRkvIdElement As Object
    Get
      Return GetValue(SelectRkvIdElementProperty)
    End Get
    Set(value As Object)
      SetValue(SelectRkvIdElementProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' May hold several app space GUIDs separated by semicolons; see cmdSelectElement_Click.
  ''' </summary>
  Public Shared DefaultAppspaceUIDProperty As DependencyProperty =
            DependencyProperty.Register("DefaultAppspaceUID", GetType(Object), GetType(ElementSelectorBox))

  Public Property DefaultAppspaceUID As Object
    Get
      Return GetValue(DefaultAppspaceUIDProperty)
    End Get
    Set(value As Object)
      SetValue(DefaultAppspaceUIDProperty, value)
    End Set
  End Property


#Region "Constructor"

  Public Sub New()

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    ' Fügen Sie weitere Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

  End Sub

#End Region

  ''' <summary>
  ''' Prefers the app space container of the enclosing region manager; without one, it falls back to
  ''' the active project's default data source and registers it in a fresh container so the dialog
  ''' can still resolve it.
  ''' </summary>
  Private Sub ElementSelectorBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Try

      Dim rm = CType(TORRANORRegionManager.FindRegionManager(Me), TORRANORRegionManager)
      If rm IsNot Nothing Then
        ' Datenschicht übernehmen
        m_Container = rm.AppSpace.UnityContainer
        m_ds = rm.AppSpace.UnityContainer.Resolve(Of ISHDataSource)
      Else
        ' Es wurden noch keine AppSpace geladen...
        m_ds = XMLProject.ActiveProject?.DefaultDataSource
        If m_ds IsNot Nothing Then
          m_Container = New Unity.UnityContainer
          m_Container.RegisterInstance(Of ISHDataSource)(m_ds)

        End If
      End If
      '  Suchbox nur initialisieren, wenn eine Implementation vorliegt
      If m_ds IsNot Nothing Then

        ' Value-changed hooks are added only when a data source was found, so without one the box
        ' never re-evaluates on property changes.
        Dim dps_uid = DependencyPropertyDescriptor.FromProperty(ElementUidProperty, GetType(ElementSelectorBox))

        If dps_uid IsNot Nothing Then
          dps_uid.AddValueChanged(Me, AddressOf OnElementUidChanged)
        End If

        Dim dps_hid = DependencyPropertyDescriptor.FromProperty(ElementHIDProperty, GetType(ElementSelectorBox))

        If dps_hid IsNot Nothing Then
          dps_hid.AddValueChanged(Me, AddressOf OnElementHIDChanged)

        End If


        Dim dps_App = DependencyPropertyDescriptor.FromProperty(ElementSelectorBox.DefaultAppspaceUIDProperty, GetType(ElementSelectorBox))
        If dps_App IsNot Nothing Then
          dps_App.AddValueChanged(Me, AddressOf OnDefaultAppsaceUIDChanged)
        End If

        ' Evaluates once at once because values set before loading raised no hooked notification;
        ' both calls run EvalElement, so ElementChanged fires twice here.
        OnElementUidChanged(Me, EventArgs.Empty)
        OnElementHIDChanged(Me, EventArgs.Empty)
      End If

    Catch ex As Exception
      ShowError(Me.GetType(), "Fehler beim laden der Standortauswahl." & vbCrLf & ex.Message, ex)
    End Try
  End Sub

  Public Sub OnElementUidChanged(sender As Object, e As EventArgs)

    EvalElement()

  End Sub

  Public Sub OnElementHIDChanged(sender As Object, e As EventArgs)

    EvalElement()

  End Sub

  ''' <summary>
  ''' HID takes precedence over UID: with both set, only the HID is looked up, e.g. ElementHID "X"
  ''' and ElementUid 7 select by HID "X". Returns the found entry or Nothing and raises
  ''' ElementChanged on each call, even when nothing was found.
  ''' </summary>
  Private Function EvalElement() As PIDXEntry
    Dim entry As PIDXEntry = Nothing

    Try

      If ElementHID IsNot Nothing AndAlso Not IsDBNull(ElementHID) Then

        ' Ermittel des Elements über die SpaceUID und dem globalen Dataspace des Projektes
        entry = DataElements.SelectElement(m_ds, New HID(CStr(ElementHID)), "")
      ElseIf ElementUid IsNot Nothing AndAlso Not IsDBNull(ElementUid) Then
        ' Ermittel des Elements über die SpaceUID und dem globalen Dataspace des Projektes
        entry = DataElements.SelectElement(m_ds, ElementUid.ToString(), "")
      End If

      ' Tooltip lines: full element path joined with " - ", the HID in parentheses, serial number,
      ' comment, then the WICommon text.
      If entry IsNot Nothing Then
        txtElement.Text = entry.Name
        Dim strToolTip As String

        strToolTip = DataElements.SelectFullElementName(m_ds, entry.HID, " - ", 0) & vbCrLf & "(" & entry.HID.ToString() & ")"

        strToolTip &= String.Format("{0}Seriennummer: {1}", vbCrLf, entry.SerialNr)

        strToolTip &= String.Format("{0}Kommentar: {1}", vbCrLf, entry.Comment)
        'The mandant specific fields (WICOMMON)
        Try
          Dim wiCommon = WICommonEntry.Load(m_ds, entry.HID)
          strToolTip &= String.Format("{0}{1}", vbCrLf, wiCommon)
          strToolTip = strToolTip.TrimEnd()
        Catch ex As Exception
          ISH.LogHandler.LogInfo(Me.GetType, $"Konnte OTWICOMMON-Element nicht zu Tooltip hinzufügen: {ex}")
        Finally
          txtElement.ToolTip = strToolTip
        End Try

      Else
        txtElement.Text = "" 'Kein Element gefunden oder gewählt
        txtElement.ToolTip = Nothing
      End If

      ' Passes the property values rather than the looked-up entry, so listeners receive exactly
      ' what was set, including Nothing or DBNull.
      RaiseEvent ElementChanged(ElementUid, ElementHID)

    Catch ex As Exception

      ' An exception replaces the shown name with the error text; the returned entry keeps
      ' whatever was found before the failure.
      txtElement.Text = "Fehler beim auswerten der Elementdaten. (" & ex.Message & ")"

    End Try

    Return entry

  End Function

  ''' <summary>
  ''' Looks up by RKV-ID prefix: first the first 10 characters, and if that yields no rows, the
  ''' first 6. A 12-character id tries 10 and then 6 characters, an 8-character id goes straight to
  ''' 6, and fewer than 6 characters does no lookup and returns Nothing. The UID of the first
  ''' matching row is then resolved to an entry; errors are logged and yield Nothing.
  ''' </summary>
  Private Function EvalRkvidEntry() As PIDXEntry

    Dim entry As PIDXEntry = Nothing

    Try

      If SelectRkvIdElement IsNot Nothing AndAlso Not IsDBNull(SelectRkvIdElement) Then

        Dim rkvid As String = CType(SelectRkvIdElement, String)
        Dim dtEntries As System.Data.DataTable = Nothing

        'via RKV-ID kürzen nach und nach
        If rkvid.Length >= 10 Then
          dtEntries = DataElements.SelectElementsByRKV_ID(m_ds, rkvid.Substring(0, 10))
        End If
        If dtEntries Is Nothing OrElse dtEntries.Rows.Count = 0 Then
          If rkvid.Length >= 6 Then
            dtEntries = DataElements.SelectElementsByRKV_ID(m_ds, rkvid.Substring(0, 6))
          End If
        End If
        ' The null-conditional comparison yields Nothing when no table was produced, which If
        ' treats as False.
        If dtEntries?.Rows?.Count > 0 Then
          Dim myUID As String = dtEntries.Rows(0).Item("UID").ToString

          ' Ermittel des Elements über die UID und dem globalen Dataspace des Projektes
          entry = DataElements.SelectElement(m_ds, myUID, "")

        End If

      End If
    Catch ex As Exception
      LogError(Me.GetType(), "Fehler beim ermitteln des RkvId Select Elementes.", ex)
    End Try

    Return entry

  End Function

  Private Sub OnDefaultAppsaceUIDChanged(sender As Object, e As EventArgs)


  End Sub

  ''' <summary>
  ''' Switches to the first app space whose security provider has this HID assigned and selects the
  ''' element there; without an HID nothing happens.
  ''' </summary>
  Private Sub cmdGoToElement_Click(sender As Object, e As RoutedEventArgs) Handles cmdGoToElement.Click

    If ElementHID IsNot Nothing AndAlso Not IsDBNull(ElementHID) Then

      ' Anwendungsspace ermitteln
      Dim space_uid = Infrastructure.AppSpaces.FirstOrDefault(
              Function(appspace) appspace.Value.SecurityProvider.IsHidAssigned(New HID(CStr(ElementHID)))).Key.ToString

      ' Wechsel in den Applikationsbereich und selektieren das Objekt
      PlugInManager.PluginSwitch.SwitchPluginTORRANOR(space_uid, CStr(ElementHID))

    End If

  End Sub

  ''' <summary>
  ''' Opens the selection dialog only when at least one app space exists; the Using block disposes
  ''' the dialog afterwards.
  ''' </summary>
  Private Sub cmdSelectElement_Click(sender As Object, e As RoutedEventArgs) Handles cmdSelectElement.Click

    Try

      If Infrastructure.AppSpaces.Count > 0 Then

        Dim dlg = FDialog.CreateDialog(Of ElementSelector, ElementSelectorViewModel)("Element auswählen...", m_Container, True)
        Using dlg
          Dim tree = CType(dlg.UIPart, ElementSelector)
          Dim vm = CType(tree.ViewModel, ElementSelectorViewModel)

          ' Only the first GUID of the semicolon list is preselected, compared case-insensitively
          ' with the app space keys. "a;b" preselects a and keeps the app space choice enabled,
          ' while "a" alone preselects it and locks the choice.
          If DefaultAppspaceUID IsNot Nothing AndAlso Not IsDBNull(DefaultAppspaceUID) Then
            vm.DefaultAppSpaceUID = DefaultAppspaceUID
            'wurde ein Standard Appspace vorgegeben? evt sogar pro Klammer halt mit ; getrennt
            Dim arrAppSpaceUID As String() = DefaultAppspaceUID.ToString.Split(";")
            If arrAppSpaceUID.Length > 0 Then
              'den ersten vorgegebener Appsace uid vorlegen
              For Each appspaceUID As Guid In Infrastructure.AppSpaces.Keys
                If appspaceUID.ToString.ToLower = arrAppSpaceUID(0).ToLower Then
                  'Gibt den vorgegeben im Appspace vor
                  vm.SelectedAppSpace = Infrastructure.AppSpaces.Item(appspaceUID)

                  vm.IsAppSpaceSelectEnabled = (arrAppSpaceUID.Length > 1)
                  'Und fertig...
                  Exit For
                End If
              Next
            End If
          End If

          'Der nächste Item soll selektiert sein
          Dim current = EvalElement()
          ' Both lookups run before the dialog opens and are captured by the handler below; the
          ' RKV entry is used only when no current element was found. The EvalElement call also
          ' raises ElementChanged.
          Dim rkvEntry = EvalRkvidEntry()

          Dim treeVM = vm.TreeViewModel

          'At this point we would like to change the selection of our treeview to the current object
          ' Wichtig,sonst fährt uns der ObjectTreeknoten alle Eltern ab  
          AddHandler treeVM.PropertyChanged,
                  Sub(dlgSender As Object, dlgEvent As PropertyChangedEventArgs)
                    ' Acts only once TreeData is set, because nodes cannot be found before the
                    ' tree is filled. The current element is selected and checked; otherwise the
                    ' RKV node is selected and expanded but not checked.
                    If dlgEvent IsNot Nothing AndAlso dlgEvent.PropertyName = NameOf(ObjectTreeViewModel.TreeData) Then
                      If current IsNot Nothing Then
                        Dim node = vm.ObjectTree.ViewModel.FindNodeByEntry(current)
                        If node IsNot Nothing Then
                          vm.ObjectTree.ViewModel.SelectNodeInTree(current)
                          node.IsChecked = True
                        End If
                      ElseIf rkvEntry IsNot Nothing Then
                        'aktueller Node ist nicht auf RKVID Ebene suchen wir uns den rkvId Node
                        Dim rkvNode = vm.ObjectTree.ViewModel.FindNodeByEntry(rkvEntry)
                        If rkvNode IsNot Nothing Then
                          vm.ObjectTree.ViewModel.SelectNodeInTree(rkvEntry)
                          rkvNode.IsExpanded = True
                        End If
                      End If
                    End If
                  End Sub

          Dim dlgResult = dlg.ShowDialog()
          If dlgResult Then
            'Wenn ein ObjectBinding vorliegt, müssen wird den DataContext anhand der Binding Expression ermitteln
            Dim bexpUid, bexpHid As BindingExpression
            Dim bndUid, bndHid As System.Windows.Data.Binding
            bexpUid = GetBindingExpression(ElementUidProperty)
            bexpHid = GetBindingExpression(ElementHIDProperty)
            bndUid = BindingOperations.GetBinding(Me, ElementUidProperty)
            bndHid = BindingOperations.GetBinding(Me, ElementHIDProperty)

            Dim vm1 = CType(dlg.UIPart.ViewModel, ElementSelectorViewModel)

            ' Only the first selected node is used, even if several were checked.
            If vm1.SelectedNodes Is Nothing OrElse vm1.SelectedNodes.Count = 0 Then
              MsgBox("Es wurden keine Elemente gewählt.", MsgBoxStyle.Information)
            Else
              ' With a binding, the value is written late-bound into the bound source object under
              ' the binding's path name, so the source object receives it rather than the
              ' control's property.
              If bndUid IsNot Nothing Then
                bexpUid.DataItem(bndUid.Path.Path) = vm1.SelectedNodes.Values.ToArray()(0).UID
              Else
                ElementUid = vm1.SelectedNodes.Values.ToArray()(0).UID
              End If

              If bndHid IsNot Nothing Then
                'Es wird ein Binding auf ElementHID verwendet
                bexpHid.DataItem(bndHid.Path.Path) = vm1.SelectedNodes.Values.ToArray()(0).HID
              Else
                ElementHID = vm1.SelectedNodes.Values.ToArray()(0).HID
              End If
            End If

          End If
        End Using
      Else
        MsgBox("Es stehen leider keine Applikationsbereiche zur Auswahl.", MsgBoxStyle.Information)
      End If

    Catch ex As Exception
      ShowError(Me.GetType(), "Fehler beim auswählen des Elementes.", ex)
    End Try

  End Sub

  Private Sub cmdClearElement_Click(sender As Object, e As RoutedEventArgs) Handles cmdClearElement.Click

    Try

      ' Bound properties are cleared in the source object and unbound ones locally; clearing an
      ' unbound property that had a value runs EvalElement through the hooks added on load.
      If MsgBox("Wollen Sie die Elementzuweisung wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Elementzuweisung löschen...") = MsgBoxResult.Yes Then
        'Wenn ein ObjectBinding vorliegt, müssen wird den DataContext anhand der Binding Expression ermitteln
        Dim bexpUid, bexpHid As BindingExpression
        Dim bndUid, bndHid As System.Windows.Data.Binding
        bexpUid = GetBindingExpression(ElementUidProperty)
        bexpHid = GetBindingExpression(ElementHIDProperty)
        bndUid = BindingOperations.GetBinding(Me, ElementUidProperty)
        bndHid = BindingOperations.GetBinding(Me, ElementHIDProperty)

        If bexpUid IsNot Nothing Then
          bexpUid.DataItem(bndUid.Path.Path) = Nothing
        Else
          ElementUid = Nothing
        End If

        If bexpHid IsNot Nothing Then
          bexpHid.DataItem(bndHid.Path.Path) = Nothing
        Else
          ElementHID = Nothing
        End If
      End If
    Catch ex As Exception
      ShowError(Me.GetType(), "Fehler beim löschen der Elementzuweisung.", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Resets only unbound properties, so a bound source is never overwritten with Nothing. Because
  ''' this runs before the hooks are removed, a reset that changes a value still runs EvalElement
  ''' and raises ElementChanged.
  ''' </summary>
  Private Sub ElementSelectorBox_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

    Try

      Dim bexElementUid, bexElementHid As BindingExpression

      bexElementUid = GetBindingExpression(ElementUidProperty)
      bexElementHid = GetBindingExpression(ElementHIDProperty)

      If bexElementUid Is Nothing Then
        ElementUid = Nothing
      End If

      If bexElementHid Is Nothing Then
        ElementHID = Nothing
      End If

      ' Removes exactly the hooks added on load so the shared descriptor no longer references this
      ' control; a later Loaded adds them again.
      Dim dps_uid = DependencyPropertyDescriptor.FromProperty(ElementUidProperty, GetType(ElementSelectorBox))

      If dps_uid IsNot Nothing Then
        dps_uid.RemoveValueChanged(Me, AddressOf OnElementUidChanged)
      End If

      Dim dps_hid = DependencyPropertyDescriptor.FromProperty(ElementHIDProperty, GetType(ElementSelectorBox))

      If dps_hid IsNot Nothing Then
        dps_hid.RemoveValueChanged(Me, AddressOf OnElementHIDChanged)
      End If

      Dim dps_App = DependencyPropertyDescriptor.FromProperty(ElementSelectorBox.DefaultAppspaceUIDProperty, GetType(ElementSelectorBox))
      If dps_App IsNot Nothing Then
        dps_App.RemoveValueChanged(Me, AddressOf OnDefaultAppsaceUIDChanged)
      End If

    Catch ex As Exception
      ISH.LogHandler.LogError(Me.GetType, "ElementSelectorBox_Unloaded", ex)
    End Try

  End Sub

End Class
