Imports ISH.LZO.Interfaces

Imports ISH.Localization
Imports ISH.Localization.ResourceManager
Imports ISH.LogHandler

Imports System.ComponentModel
Imports System.Data.Common

Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity

Imports System.IO
Imports System.Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Imports ISH.XMLStructure

Namespace UI

    ''' <summary>
    ''' Custom Editor Panel for TORRANOR
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class ObjectEditingPanel
        Inherits UserControl

        ''' <summary>
        ''' Public Constant, shown when the EditPanel is empty.
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared NoElementEdit As String = "keine Elementbearbeitung geladen"

#Region "Attached Properties"

        Private Shared ElementIsEnabled As New Dictionary(Of FrameworkElement, Boolean)
        Private Shared ElementIsReadOnly As New Dictionary(Of FrameworkElement, Boolean)

        ''' <summary>
        ''' Attached Property to Exclude Elements from the 'ReadOnly' Setting
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly DoNotChangeIsReadOnlyProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DoNotChangeIsReadOnly",
            GetType(Boolean), GetType(ObjectEditingPanel),
            New PropertyMetadata(False))

        ''' <summary>
        ''' Standard getter for the attached DoNotChangeIsReadOnly flag. An element that never had
        ''' the flag set returns the registered default, False. A null element throws
        ''' ArgumentNullException here instead of failing inside GetValue.
        ''' </summary>
        Public Shared Function GetDoNotChangeIsReadOnly(ByVal element As DependencyObject) As Boolean
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If
            Return CBool(element.GetValue(DoNotChangeIsReadOnlyProperty))
        End Function

        ''' <summary>
        ''' Setter counterpart, usable from XAML and code. The value is stored on the element
        ''' itself, so the flag travels with that element wherever it is hosted.
        ''' </summary>
        Public Shared Sub SetDoNotChangeIsReadOnly(ByVal element As DependencyObject, ByVal value As Boolean)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If
            element.SetValue(DoNotChangeIsReadOnlyProperty, value)
        End Sub

#End Region

#Region "Members"

        ''' <summary>
        ''' DataSource Object
        ''' </summary>
        ''' <remarks></remarks>
        Private m_ds As ISHDataSource

        ''' <summary>
        ''' Application Space for this Kernel
        ''' </summary>
        ''' <remarks></remarks>
        Private m_AppSpace As ApplicationSpace

        ''' <summary>
        ''' Region Manager for this ObjectEditingPanel
        ''' </summary>
        ''' <remarks></remarks>
        Private m_RegionManager As IRegionManager

        ''' <summary>
        ''' The control currently shown in panHost, or Nothing when the view is empty.
        ''' LoadEditingPanel, ClearView and OnCanView replace or clear it.
        ''' </summary>
        Private m_CurrentPanel As UserControl
        ''' <summary>
        ''' Mirrors the last enable state passed to SetElementEnable for m_CurrentPanel. It is reset
        ''' to False when the current panel is detached in ClearView or in LoadEditingPanel's swap,
        ''' so the next editable selection calls SetElementEnable again.
        ''' </summary>
        Private m_CurrentPanelEnableState As Boolean = False
        ''' <summary>
        ''' Dictionary of the View as CacheItems, Key is Objekt_Type_UID
        ''' </summary>
        ''' <remarks></remarks>
        Private m_PanelCacheByType As New Dictionary(Of Guid, EditPanelCacheItem)

        ''' <summary>
        ''' Dictionary of the View as CacheItems, Key is HID_EDIT
        ''' </summary>
        ''' <remarks></remarks>
        Private m_PanelCacheByEdit As New Dictionary(Of Guid, EditPanelCacheItem)

        ''' <summary>
        ''' The view model shared with the hosted control. It is set by the Loaded handler or by
        ''' DataContextChanged. ViewElement, OnSave, OnCancel and OnDataChanged dereference it
        ''' directly, so it has to exist before any of them runs.
        ''' </summary>
        Private m_ObjectPanelEditModelView As ObjectEditingPanelViewModel

        ''' <summary>
        ''' Maps each element of the current panel whose Tag is a string to that tag.
        ''' LoadEditingPanel rebuilds it whenever the shown control changes, and RunObjectQueries
        ''' reads it.
        ''' </summary>
        Private m_BoundObjects As Dictionary(Of FrameworkElement, String)

        ''' <summary>
        ''' When True, DataBindObject loads an empty element instead of the stored one, and
        ''' ViewElement uses the type's new-edit layout.
        ''' </summary>
        Private m_NewElement As Boolean = False

        Private m_Entry As PIDXEntry

        ''' <summary>
        ''' The parameter of the last selection. The pending-changes prompt in ViewElement saves
        ''' with this parameter, which belongs to the entry still shown, not with the newly selected
        ''' one.
        ''' </summary>
        Private m_LastParam As Object

        ''' <summary>
        ''' Chooses between the application-wide commands and the panel's own buttons. It is read on
        ''' load and every time CanExecuteChanged has to be raised.
        ''' </summary>
        Private m_RegisterUICommands As Boolean = True

        ''' <summary>
        ''' When not Guid.Empty, ViewElement loads this edit layout regardless of the entry's type
        ''' and does not load a data row.
        ''' </summary>
        Private m_EditID As Guid = Guid.Empty

        ''' <summary>
        ''' When empty, OnSave writes through the infrastructure container; otherwise it updates the
        ''' table with this name.
        ''' </summary>
        Private m_TableName As String = String.Empty

#End Region

#Region "Properties"
        ''' <summary>
        ''' Set this Property when The usercontrol is used without a detail-view in a non Kernel-Ribbon Window
        ''' </summary>
        ''' <remarks></remarks>
        Public Property NewElement() As Boolean
            Get
                Return m_NewElement
            End Get
            Set(value As Boolean)
                m_NewElement = value
                ' Collapses the panel's own command stack while NewElement is True and shows it
                ' again otherwise.
                If m_NewElement Then
                    Me.stkCommands.Visibility = Windows.Visibility.Collapsed
                Else
                    Me.stkCommands.Visibility = Windows.Visibility.Visible
                End If
            End Set
        End Property

        ''' <summary>
        ''' Like NewElement, this selects the type's new-edit layout in ViewElement. DataBindObject
        ''' still loads the full stored element, because it reads only m_NewElement.
        ''' </summary>
        Public Property UseNewEdit As Boolean = False

        ''' <summary>
        ''' Set this Property when The usercontrol is used without a detail-view in a non Kernel-Ribbon Window
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Entry() As PIDXEntry
            Get
                Return m_Entry
            End Get
            Set(ByVal value As PIDXEntry)
                m_Entry = value
                ' The parameter reuses the entry's HID and GUID. The Loaded handler is called by
                ' hand so the view model and commands exist before OnEdit runs, even on a panel
                ' that was never loaded; its DataContext check keeps a later real Loaded event
                ' from repeating the setup.
                Dim p As New SingleEntryCommandParameter(CStr(m_Entry.HID), m_Entry.GUID, m_Entry)
                ObjectEditingPanel_Loaded(Me, New System.Windows.RoutedEventArgs)
                OnEdit(p)
            End Set
        End Property

        Public Property RegisterUICommands As Boolean
            Get
                Return m_RegisterUICommands
            End Get

            Set(ByVal value As Boolean)
                m_RegisterUICommands = value
            End Set
        End Property

        Public Property EditID As Guid
            Get
                Return m_EditID
            End Get
            Set(ByVal value As Guid)
                m_EditID = value
                ' Runs the same one-time setup. When that setup assigns the DataContext,
                ' DataContextChanged sees the new EditID and calls OnEdit, so setting EditID on an
                ' unloaded panel is enough to show the layout. If a DataContext already exists,
                ' nothing is loaded here.
                ObjectEditingPanel_Loaded(Me, New System.Windows.RoutedEventArgs)
            End Set
        End Property

        Public Property TableName As String
            Get
                Return m_TableName
            End Get
            Set(ByVal Value As String)
                m_TableName = Value
            End Set
        End Property

        Public ReadOnly Property PanelCacheByEdit As Dictionary(Of Guid, EditPanelCacheItem)
            Get
                Return m_PanelCacheByEdit
            End Get
        End Property

        Public ReadOnly Property PanelCacheByType As Dictionary(Of Guid, EditPanelCacheItem)
            Get
                Return m_PanelCacheByType
            End Get
        End Property

        ''' <summary>
        ''' The setter rebinds cmdSave too, so a replaced command takes effect on the button at
        ''' once. Unless replaced, the getter returns the command built in the constructor.
        ''' </summary>
        Public Property SaveCommand() As DelegateCommand(Of SingleEntryCommandParameter)
            Get
                Return m_SaveCommand
            End Get
            Set(value As DelegateCommand(Of SingleEntryCommandParameter))
                m_SaveCommand = value
                Me.cmdSave.Command = value
            End Set
        End Property
        Private m_SaveCommand As DelegateCommand(Of SingleEntryCommandParameter)

        ''' <summary>
        ''' Same pattern as SaveCommand, applied to cmdCancel.
        ''' </summary>
        Public Property CancelCommand() As DelegateCommand(Of SingleEntryCommandParameter)
            Get
                Return m_CancelCommand
            End Get
            Set(value As DelegateCommand(Of SingleEntryCommandParameter))
                m_CancelCommand = value
                Me.cmdCancel.Command = value
            End Set
        End Property
        Private m_CancelCommand As DelegateCommand(Of SingleEntryCommandParameter)
        ''' <summary>
        ''' When False, ViewElement saves pending changes without asking, and OnSave shows no
        ''' success box.
        ''' </summary>
        Public Property ShowInfoOnSave As Boolean = True


#End Region


#Region "Construktor / Initialisierung"

        ''' <summary>
        ''' Konstruktor with necessary Parameters
        ''' </summary>
        ''' <param name="ds"></param>
        ''' <param name="AppSpace"></param>
        ''' <param name="regionmanager"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ds As ISHDataSource, ByVal AppSpace As ApplicationSpace, ByVal regionmanager As IRegionManager, registry As IRegionViewRegistry)

            InitializeComponent()

            m_ds = ds
            m_AppSpace = AppSpace
            Me.m_RegionManager = regionmanager

            ' Both commands are built here, not in Loaded, so the command properties and the
            ' button wiring can see them at once. OnCanSave takes no argument; VB's relaxed
            ' delegate conversion lets it stand in for the parameterised canExecute.
            m_SaveCommand = New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnSave,
                                                                                AddressOf OnCanSave)
            m_CancelCommand = New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnCancel,
                                                                                AddressOf OnCanCancel)
        End Sub

        ''' <summary>
        ''' Initial, when the Controls are set to the DataContext
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub ObjectEditingPanel_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            ' DirectCast throws if the new DataContext is neither Nothing nor an
            ' ObjectEditingPanelViewModel. With a fixed EditID the panel loads right away from an
            ' empty parameter, because ViewElement's EditID branch does not read PIDXEntry.
            m_ObjectPanelEditModelView = DirectCast(e.NewValue, ObjectEditingPanelViewModel)

            If EditID <> Guid.Empty Then
                OnEdit(New SingleEntryCommandParameter(Nothing, Nothing, Nothing))
            End If
        End Sub


        Private Sub ObjectEditingPanel_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
            'Kommandos laden, ViewModel laden und die 4 UI-Commands registrieren

            Try

                ' This check makes the setup run once. The first call assigns the DataContext, so
                ' later Loaded events, including those forced by the Entry and EditID setters, do
                ' not register the commands again.
                If Me.DataContext Is Nothing Then
                    ' With shared commands, this panel's Edit and View handlers and its Save and
                    ' Cancel commands join the application space's commands by name. Any invoker
                    ' of those names therefore reaches this panel.
                    If RegisterUICommands Then
                        Dim cmdEdit As New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnEdit, AddressOf OnCanEdit)
                        m_AppSpace.GetCommand("TORRANOR_Object_Edit").RegisterCommand(cmdEdit)

                        Dim cmdView As New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnView, AddressOf OnCanView)
                        m_AppSpace.GetCommand("TORRANOR_Object_View").RegisterCommand(cmdView)

                        m_AppSpace.GetCommand("TORRANOR_Save").RegisterCommand(m_SaveCommand)
                        m_AppSpace.GetCommand("TORRANOR_Cancel").RegisterCommand(m_CancelCommand)
                    Else
                        ' Otherwise only the panel's own buttons drive saving and cancelling.
                        Me.cmdSave.Command = m_SaveCommand
                        Me.cmdCancel.Command = m_CancelCommand
                    End If

                    ' Resolved from Unity. Assigning the DataContext on the next line raises
                    ' DataContextChanged, which stores the same instance again.
                    m_ObjectPanelEditModelView = m_AppSpace.UnityContainer.Resolve(Of ObjectEditingPanelViewModel)()

                    Me.DataContext = m_ObjectPanelEditModelView
                End If

            Catch ex As Exception
                ' Any failure in this setup is shown and swallowed. If the DataContext is still
                ' Nothing afterwards, the next Loaded call tries the setup again.
                MsgBox("Fehler beim Laden des Bearbeitungsfensters!" & vbNewLine &
                       ex.Message, vbCritical)
            End Try
        End Sub

#End Region

#Region "Command-Delegates"

        ''' <summary>
        ''' Reaktion auf den TORRANOR_Object-View-Befehl. Hier wird nur entschieden
        ''' </summary>
        ''' <param name="param"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function OnCanView(ByVal param As SingleEntryCommandParameter) As Boolean

            If param Is Nothing Then
                Return False
            End If

            Dim CmdView = m_AppSpace.GetCommand("TORRANOR_Object_View")
            Dim CmdEdit = m_AppSpace.GetCommand("TORRANOR_Object_Edit")

            'Abfrage der Rechte
            Dim CanView As Boolean
            Dim CanEdit As Boolean

            ' Entries from a view are checked against their OriginalHID and all other entries
            ' against the parameter's HID text. For each, the security provider is asked about
            ' both the view and the edit command ids.
            If TypeOf (param.PIDXEntry) Is PIDXViewEntry Then
                CanView = m_AppSpace.SecurityProvider.IsCommandAviable(CmdView.Id,
                                                                  DirectCast(param.PIDXEntry, PIDXViewEntry).OriginalHID)
                CanEdit = m_AppSpace.SecurityProvider.IsCommandAviable(CmdEdit.Id,
                                                                  DirectCast(param.PIDXEntry, PIDXViewEntry).OriginalHID)
            Else
                CanView = m_AppSpace.SecurityProvider.IsCommandAviable(CmdView.Id, param.HID.ToString)
                CanEdit = m_AppSpace.SecurityProvider.IsCommandAviable(CmdEdit.Id, param.HID.ToString)
            End If

            'Wenn ich Rechte zum lesen UND NICHT zum bearbeiten habe
            If CanView Xor CanEdit Then
                ' Xor holds when exactly one right is present. A view right without an edit right
                ' gives True, as does an edit right alone; having both rights gives False.
                Return True
            ElseIf CanView AndAlso CanEdit Then
                Return False
            Else
                ' This branch runs when neither right is held. A CanExecute query
                ' alone then detaches the current panel and shows the message.
                Me.panHost.Children.Remove(m_CurrentPanel) : Me.m_CurrentPanel = Nothing
                Me.ShowEditInfo("Sie haben leider keine Rechte zum anzeigen.")
                Return False
            End If
        End Function

        Private Sub OnView(ByVal param As SingleEntryCommandParameter)
            ' Viewing loads the same layout as editing but does not subscribe to row changes.
            ' ViewElement's own rights check then decides the panel's enable state.
            ViewElement(param)
        End Sub

        Private Function OnCanEdit(ByVal param As SingleEntryCommandParameter) As Boolean

            If param Is Nothing Then
                Return False
            End If

            Dim cmdEdit = m_AppSpace.GetCommand("TORRANOR_Object_Edit")

            ' As in OnCanView, view entries are judged by their OriginalHID. A denied right writes
            ' the message into lblEditInfo without changing the label's visibility, which stays as
            ' ShowEditInfo last set it. Because this method runs as CanExecute, the text can
            ' change whenever the command is re-queried.
            If TypeOf (param.PIDXEntry) Is PIDXViewEntry Then
                If m_AppSpace.SecurityProvider.IsCommandAviable(cmdEdit.Id,
                                                            DirectCast(param.PIDXEntry, PIDXViewEntry).OriginalHID) Then
                    Return True
                Else
                    Me.lblEditInfo.Text = "Sie haben leider keine Rechte zum bearbeiten."
                    Return False
                End If
            Else
                If m_AppSpace.SecurityProvider.IsCommandAviable(cmdEdit.Id, param.HID.ToString) Then
                    Return True
                Else
                    Me.lblEditInfo.Text = "Sie haben leider keine Rechte zum bearbeiten."
                    Return False
                End If
            End If

        End Function

        Public Sub OnEdit(ByVal param As SingleEntryCommandParameter)
            ' ViewElement loads the layout and data first, so the DataContext checked below is
            ' whatever DataWrapper yields for the newly bound row.
            ViewElement(param)

            Try
                If Me.m_CurrentPanel IsNot Nothing Then
                    If Me.m_CurrentPanel.DataContext IsNot Nothing Then
                        Dim DRV As DataRowView

                        ' A plain DataRowView is used directly; any other context is read
                        ' late-bound through its Row member, which must yield a DataRowView.
                        ' Subscribing to RowChanging on the whole table sends every change to the
                        ' row to OnDataChanged.
                        If TypeOf (Me.m_CurrentPanel.DataContext) Is DataRowView Then
                            DRV = DirectCast(Me.m_CurrentPanel.DataContext, DataRowView)
                        Else
                            DRV = Me.m_CurrentPanel.DataContext.Row
                        End If
                        AddHandler DRV.Row.Table.RowChanging, AddressOf Me.OnDataChanged
                    End If
                End If
            Catch ex As Exception
                ' A failure here only loses dirty tracking. It is logged, and the panel stays
                ' shown.
                ISH.LogHandler.LogError(GetType(ObjectEditingPanel), "Fehler beim anhägen des Events zur Datenbearbeitung.", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Wird zur Bearbeitung die Zeile in der Tabelle als Drv als DataContext gesetzt, sowie die IsDirty-Property zurückgesetzt
        ''' </summary>
        ''' <param name="param"></param>
        ''' <remarks></remarks>
        Private Sub ViewElement(ByVal param As SingleEntryCommandParameter)

            Try
                txtInfo.Text = ""

                ' Pending changes are offered for saving only when all four hold: the previous
                ' entry was editable, the view model is dirty, the user started this selection,
                ' and the shared Save command can run with the previous parameter.
                If OnCanEdit(m_ObjectPanelEditModelView.EntryParam) AndAlso
                        CBool(m_ObjectPanelEditModelView.IsDirty) AndAlso
                        param.IsUserInitiated AndAlso
                        m_AppSpace.GetCommand("TORRANOR_Save").CanExecute(m_LastParam) Then
                    ' With ShowInfoOnSave False the save runs without a prompt. Answering No only
                    ' clears IsDirty.
                    If Not ShowInfoOnSave OrElse
                        MsgBox("Wollen Sie die Änderungen speichern?", vbQuestion + vbYesNo, "Speichern...") =
                            MsgBoxResult.Yes Then
                        ' The view model's own SaveCommand takes precedence over this panel's
                        ' SaveCommand.
                        If m_ObjectPanelEditModelView IsNot Nothing AndAlso m_ObjectPanelEditModelView.SaveCommand IsNot Nothing Then
                            m_ObjectPanelEditModelView.SaveCommand.Execute(m_LastParam)
                        Else
                            SaveCommand.Execute(m_LastParam)
                        End If
                    Else
                        m_ObjectPanelEditModelView.IsDirty = False
                    End If
                End If

                'Die Parameter sichern und bei Speichern wieder abholen
                m_LastParam = param
                Dim strXAML As String = String.Empty
                ' guidEditId becomes the cache key and stays Guid.Empty when the type has no
                ' matching edit id, so all such types share one cache entry. Example: type A
                ' stores layout X under the empty key; type B with layout Y then finds that entry,
                ' sees that Y differs from X, and a new control is built.
                Dim guidEditId As Guid = Guid.Empty

                If EditID = Guid.Empty Then
                    Dim guidTypeId As Guid = param.PIDXEntry.TypeId

                    'NEW Support
                    If m_AppSpace.ObjectTypes.ContainsKey(param.PIDXEntry.TypeId) Then
                        ' NewElement and UseNewEdit both select the new-edit layout and NewEditId;
                        ' otherwise the default layout and EditId are used. An unknown type leaves
                        ' strXAML empty and ends in the NoElementEdit message.
                        If NewElement OrElse UseNewEdit Then
                            strXAML = DataTypes.GetNewEditXAMLForType(m_ds, m_AppSpace, param.PIDXEntry.TypeId)
                            If m_AppSpace.ObjectTypes(guidTypeId).NewEditId.HasValue Then guidEditId = m_AppSpace.ObjectTypes(guidTypeId).NewEditId.Value
                        Else
                            strXAML = DataTypes.GetDefaultEditXAMLForType(m_ds, m_AppSpace, param.PIDXEntry.TypeId)
                            If m_AppSpace.ObjectTypes(guidTypeId).EditId.HasValue Then guidEditId = m_AppSpace.ObjectTypes(guidTypeId).EditId.Value
                        End If
                    End If

                    If Not strXAML = String.Empty Then
                        ' Only after the layout has loaded does DataBindObject fetch and bind the
                        ' row. On failure the message returned by LoadEditingPanel is shown
                        ' instead.
                        Dim strResult As String = LoadEditingPanel(guidEditId, True, strXAML)
                        If strResult = String.Empty Then
                            DataBindObject(param.PIDXEntry)
                        Else
                            ShowEditInfo("Fehler beim Erstellen der Bearbeitungsvorlage" & vbNewLine & strResult)
                        End If
                    Else
                        ShowEditInfo(NoElementEdit)
                    End If
                Else
                    ' With a fixed EditID the layout comes from that id, and the panel is bound
                    ' straight to DataWrapper. No row is selected and no SQL tags run, so the
                    ' panel shows whatever data the view model already holds.
                    strXAML = DataTypes.GetEditXAMLFromEditID(m_ds, EditID)
                    Dim strResult As String = LoadEditingPanel(EditID, True, strXAML)
                    If strResult = String.Empty Then
                        Dim b As New Binding("DataWrapper")
                        b.Source = m_ObjectPanelEditModelView
                        m_CurrentPanel.SetBinding(FrameworkElement.DataContextProperty, b)
                    Else
                        ShowEditInfo("Fehler beim Erstellen der Bearbeitungsvorlage" & vbNewLine & strResult)
                    End If
                End If

                ' Save and Cancel are re-queried here because the dirty state or the shown panel
                ' may have changed. The DirectCast in the other branch expects the buttons to hold
                ' DelegateCommand(Of SingleEntryCommandParameter), as set by Loaded or by the
                ' command properties.
                If RegisterUICommands Then
                    m_AppSpace.GetCommand("TORRANOR_Save").RaiseCanExecuteChanged()
                    m_AppSpace.GetCommand("TORRANOR_Cancel").RaiseCanExecuteChanged()
                Else
                    DirectCast(cmdSave.Command, DelegateCommand(Of SingleEntryCommandParameter)).RaiseCanExecuteChanged()
                    DirectCast(cmdCancel.Command, DelegateCommand(Of SingleEntryCommandParameter)).RaiseCanExecuteChanged()
                End If

                'Hier wird sichergestellt, dass der Parameter immer geändert wird. 
                'Das passierte nachweislich nicht, wenn der Ausgewählte Eintrag bereits in der Wortliste angehakt war
                m_ObjectPanelEditModelView.EntryParam = param

                'Wenn Element editierbar UND dazu leere template-Elements bearbeitbar sind

                Dim EditTemplatesCmd = m_AppSpace.GetCommand("TORRANOR_EditTemplates")
                'Mit HID.IsTemplate wird auf einen endenden @ getestet.
                'Sonst wird die HID als GUID Empty und GUIDEmpty.HID hat keinen abschließenden @.
                Dim IsTemplate As Boolean = param.HID.IsTemplate AndAlso Not EditTemplatesCmd Is Nothing

                ' A template HID counts as editable only when the TORRANOR_EditTemplates command
                ' exists. m_CurrentPanelEnableState avoids walking the panel again when its state
                ' is unchanged.
                If OnCanEdit(param) OrElse IsTemplate Then
                    If Not m_CurrentPanelEnableState Then
                        m_CurrentPanelEnableState = True
                        SetElementEnable(m_CurrentPanel, True)
                    End If
                Else
                    If m_CurrentPanelEnableState Then
                        m_CurrentPanelEnableState = False
                        SetElementEnable(m_CurrentPanel, False)
                    End If
                End If

                'Check-Visibility
                SetVisibility(m_CurrentPanel)

            Catch ex As Exception
                ' A failure anywhere in the sequence is shown once and repeated in txtInfo. The
                ' panel may then be left partly updated.
                ISH.LogHandler.ShowError(GetType(ObjectEditingPanel), "Typebearbeitung konnte nicht geladen werden!" & vbNewLine & ex.Message, ex)
                txtInfo.Text = "Fehler: " & ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Walks the element tree by reflection instead of the logical tree. It follows the members
        ''' named content, child, children and items, so it reaches controls that expose any of
        ''' those names.
        ''' </summary>
        Private Sub SetVisibility(ByVal Parent As FrameworkElement)
            If Parent Is Nothing Then Exit Sub

            'Check-Visibility
            Dim VisibleInAppSpaces As String = AttachedProperties.GetVisibleInAppSpace(Parent)
            ' VisibleInAppSpace holds a semicolon-separated list of application-space GUIDs or
            ' names, and an empty value leaves the element alone. Example: "Alpha;Beta" keeps the
            ' element only in a space whose name, ignoring case, is alpha or beta. An entry that
            ' parses as a GUID is compared with the space id instead.
            If VisibleInAppSpaces <> String.Empty Then
                Dim Show As Boolean = False

                For Each strSplit As String In VisibleInAppSpaces.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    Dim AppSpaceId As Guid
                    If Guid.TryParse(strSplit, AppSpaceId) Then
                        If m_AppSpace.Id = AppSpaceId Then
                            Show = True
                            Exit For
                        End If
                    Else
                        If m_AppSpace.Name.ToLower = strSplit.ToLower Then
                            Show = True
                            Exit For
                        End If
                    End If
                Next

                ' The walk only collapses: a matching element keeps whatever visibility it already
                ' has. Children of a collapsed element are still visited below.
                If Not Show Then
                    Parent.Visibility = Windows.Visibility.Collapsed
                End If
            End If

            Dim tmp As Object
            Dim res As Object

            'Content - Properties
            res = GetPropertyValue(Parent, "content")
            If Not res Is Nothing AndAlso TypeOf res Is FrameworkElement Then
                SetVisibility(DirectCast(res, FrameworkElement))
            End If

            'Child - Properties
            res = GetPropertyValue(Parent, "child")
            If Not res Is Nothing AndAlso TypeOf res Is FrameworkElement Then
                SetVisibility(DirectCast(res, FrameworkElement))
            End If

            'Children - Collection --> Grid, WrapPanel, StackPanel, ...
            tmp = GetPropertyValue(Parent, "children")
            If Not tmp Is Nothing Then
                ' Children of panels are passed on as they are. Items are filtered to
                ' FrameworkElement because an ItemsControl may hold plain data objects.
                For Each res In tmp
                    SetVisibility(res)
                Next
            End If

            'Items - Collection --> ItemsControl, TabControl, ...
            tmp = GetPropertyValue(Parent, "items")
            If Not tmp Is Nothing Then
                For Each res In tmp
                    If TypeOf res Is FrameworkElement Then
                        SetVisibility(DirectCast(res, FrameworkElement))
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Has to Refer on the ViewModel.IsRecord...
        ''' </summary>
        ''' <param name="param"></param>
        ''' <remarks></remarks>
        Public Sub OnSave(ByVal param As SingleEntryCommandParameter)
            ' Without a loaded row there is nothing to save. The command then returns silently and
            ' leaves ValidationErrorText unchanged.
            If m_ObjectPanelEditModelView.Data Is Nothing Then Return

            ' Column errors already on the row block saving before any required-field check. Their
            ' texts reach ValidationErrorText through GetSaveReason.
            If Not m_ObjectPanelEditModelView.Data.Row.HasErrors Then
                'keine Fehler --> Speichern
                Try
                    'Tabelle prüfen, ob alle TableFields gefüllt sind
                    Dim lstErrors As New List(Of String)
                    ' HIDs starting with "@" skip the required-field check, so such entries can be
                    ' saved with required columns left empty.
                    If Not m_ObjectPanelEditModelView.Data("HID").ToString.StartsWith("@") Then
                        ' The object type is looked up by the row's TYPE_UID and then asked for a
                        ' field definition per column name. A column without a definition is not
                        ' checked.
                        Dim EditType As ObjectType = m_AppSpace.ObjectTypes(CType(m_ObjectPanelEditModelView.Data("TYPE_UID"), Guid))
                        If EditType IsNot Nothing Then
                            For Each Col As DataColumn In m_ObjectPanelEditModelView.Data.Row.Table.Columns
                                Dim Field As ObjectTypeFieldDefinition = EditType(Col.ColumnName)
                                If Field IsNot Nothing AndAlso Field.IsRequired Then
                                    ' DBNull and values whose text is empty both count as missing.
                                    ' Example: required columns NAME empty and CODE DBNull give
                                    ' two names and the plural message.
                                    If IsDBNull(m_ObjectPanelEditModelView.Data.Row(Col)) OrElse
                                        m_ObjectPanelEditModelView.Data.Row(Col).ToString = String.Empty Then
                                        lstErrors.Add(Col.ColumnName)
                                    End If
                                End If
                            Next
                        End If
                    End If

                    Dim strError As String

                    If lstErrors.Count = 0 Then
                        param.ValidationErrorText = String.Empty

                        'Information: bekomme ich einen Kunden befüllt, dann die Tablename sichern
                        'und hier wieder holen
                        If TableName = String.Empty Then
                            ' Without a TableName the row is written through the infrastructure
                            ' container, together with the security provider's UID; with a
                            ' TableName it is written to that table.
                            DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer,
                                                            m_ObjectPanelEditModelView.Data.Row.Table, False, m_AppSpace.SecurityProvider.UID)
                        Else
                            'Update on CUstomerTable
                            DataElements.UpdateDataElements(m_ds, m_ObjectPanelEditModelView.Data.Row.Table, TableName)
                        End If

                        ' EndEdit closes the edit that OnDataChanged opened. IsDirty is then
                        ' cleared, so Save and Cancel report False on the re-query below.
                        m_ObjectPanelEditModelView.Data.EndEdit()
                        m_ObjectPanelEditModelView.IsDirty = False

                        If ShowInfoOnSave Then
                            MsgBox("Daten wurden erfolgreich gespeichert!", vbInformation, "Speichern...")
                        End If

                        If RegisterUICommands Then
                            m_AppSpace.GetCommand("TORRANOR_Save").RaiseCanExecuteChanged()
                            m_AppSpace.GetCommand("TORRANOR_Cancel").RaiseCanExecuteChanged()
                        Else
                            DirectCast(cmdSave.Command, DelegateCommand(Of SingleEntryCommandParameter)).RaiseCanExecuteChanged()
                            DirectCast(cmdCancel.Command, DelegateCommand(Of SingleEntryCommandParameter)).RaiseCanExecuteChanged()

                            ' Without shared registration, the shared Save command is still
                            ' executed with the same parameter after the local save, so handlers
                            ' registered there also receive it.
                            m_AppSpace.GetCommand("TORRANOR_Save").Execute(param)
                        End If

                    ElseIf lstErrors.Count = 1 Then
                        ' One missing field gives the singular text and several give the plural.
                        ' The text is also stored in param.ValidationErrorText for the caller.
                        strError = String.Format("Das Pflichtfeld {0} ist nicht ausgefüllt.",
                                                 Join(lstErrors.ToArray, ", ").TrimEnd(", ".ToCharArray))
                        param.ValidationErrorText = strError
                        ISH.LogHandler.ShowWarn(GetType(ObjectEditingPanel), strError, Nothing)
                    Else
                        strError = String.Format("Die Pflichtfelder {0} sind nicht ausgefüllt.",
                                                 Join(lstErrors.ToArray, ", ").TrimEnd(", ".ToCharArray))
                        param.ValidationErrorText = strError
                        ISH.LogHandler.ShowWarn(GetType(ObjectEditingPanel), strError, Nothing)
                    End If

                Catch ex As Exception
                    ' A failure while checking or writing leaves IsDirty and the open edit in
                    ' place, so the user can retry or cancel.
                    Dim strError As String = "Fehler beim Speichern der Daten!" & vbNewLine & ex.Message
                    param.ValidationErrorText = strError
                    ISH.LogHandler.ShowError(GetType(ObjectEditingPanel), strError, "Speichern...", ex)
                End Try
            Else
                'Fehler!!!
                Dim strError As String = "Die Daten können nicht gespeichert werden!" & vbNewLine & GetSaveReason()
                param.ValidationErrorText = strError
                ISH.LogHandler.ShowWarn(GetType(ObjectEditingPanel), strError, "Speichern...", Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Has to Refer on the ViewModel.Data...
        ''' </summary>
        ''' <param name="param"></param>
        ''' <remarks></remarks>
        Public Sub OnCancel(ByVal param As SingleEntryCommandParameter)
            If Not m_ObjectPanelEditModelView.Data Is Nothing Then
                Dim dr As DataRowView
                dr = m_ObjectPanelEditModelView.Data

                ' Data is cleared before RejectChanges and assigned again afterwards, so anything
                ' bound to Data receives the restored row as a fresh assignment.
                m_ObjectPanelEditModelView.Data = Nothing
                ' RejectChanges restores the row's last accepted values. For a row that was only
                ' ever added, it removes the row from its table.
                dr.Row.RejectChanges()
                m_ObjectPanelEditModelView.Data = dr
                m_ObjectPanelEditModelView.IsDirty = False

                If RegisterUICommands Then
                    m_AppSpace.GetCommand("TORRANOR_Save").RaiseCanExecuteChanged()
                    m_AppSpace.GetCommand("TORRANOR_Cancel").RaiseCanExecuteChanged()
                Else
                    DirectCast(cmdSave.Command, DelegateCommand(Of SingleEntryCommandParameter)).RaiseCanExecuteChanged()
                    DirectCast(cmdCancel.Command, DelegateCommand(Of SingleEntryCommandParameter)).RaiseCanExecuteChanged()

                    ' As in OnSave, the local path afterwards forwards the cancel to the shared
                    ' Cancel command.
                    m_AppSpace.GetCommand("TORRANOR_Cancel").Execute(param)
                End If
            End If
        End Sub

#End Region

#Region "Ausfiltern der Elemente"

        ''' <summary>
        ''' An empty text hides the label and any other text shows it. LoadEditingPanel passes an
        ''' empty string to clear earlier messages.
        ''' </summary>
        Private Sub ShowEditInfo(ByVal text As String)
            'Hier eine Fehlermeldung und eine Aktualisierung triggern
            If text = String.Empty Then
                Me.lblEditInfo.Visibility = Windows.Visibility.Collapsed
            Else
                Me.lblEditInfo.Visibility = Windows.Visibility.Visible
            End If
            Me.lblEditInfo.Text = text
        End Sub

        ''' <summary>
        ''' Aktiviert oder deaktiviert alle Elemente.
        ''' </summary>
        ''' <param name="enable">true = aktivieren, false = deaktivieren</param>
        ''' <remarks></remarks>
        Public Sub SetElementEnable(ByVal enable As Boolean)
            ' Targets the current panel, which is Nothing when the view is empty.
            SetElementEnable(m_CurrentPanel, enable)
        End Sub

        Public Sub SetElementEnable(ByVal parent As FrameworkElement, ByVal enable As Boolean)
        End Sub

        ''' <summary>
        ''' Looks for a property by case-insensitive name among all properties TypeDescriptor
        ''' reports, attached ones included, and returns its DependencyProperty. The first name
        ''' match decides: if that match is a plain CLR property, the result is Nothing.
        ''' </summary>
        Private Function HasDependencyProperty(obj As Object, name As String) As DependencyProperty
            Dim properties As PropertyDescriptorCollection =
                TypeDescriptor.GetProperties(obj, New Attribute() {New PropertyFilterAttribute(
                                                                   PropertyFilterOptions.All)})

            For Each p As PropertyDescriptor In properties
                If p.Name.ToLower = name.ToLower Then
                    Dim depd As DependencyPropertyDescriptor =
                        DependencyPropertyDescriptor.FromProperty(p)
                    If depd IsNot Nothing Then
                        Return depd.DependencyProperty
                    Else
                        Return Nothing
                    End If
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Mittels DependencyObject und dem DependencyProperty kann überprüft werden, ob ein Binding vorhanden ist
        ''' </summary>
        ''' <param name="element"></param>
        ''' <param name="dp"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function HasBinding(ByVal element As DependencyObject, ByVal dp As DependencyProperty) As Boolean
            ' True only when a binding expression exists for that property on that element. A
            ' value set directly or by a style does not count as a binding.
            Return BindingOperations.GetBindingExpression(element, dp) IsNot Nothing
        End Function

        ''' <summary>
        ''' Lässt die öffentlichen Properties eines Object iterieren und den Wert eines Properties ermitteln.
        ''' Das PropertyInfo-Typ muss mit DependencyProperty-typ übereinstimmen, um hier gefunden zu werden
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <param name="name"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetPropertyValue(ByVal obj As Object, ByVal name As String) As Object
            'Ermöglicht den Zugriff auf das Property-Walking und ermöglicht es über eine Schleife
            'bestimmte Properties über ihren Name anzusprechen bzw. den Wert des Extra-Binding-Property abzurufen
            Dim p As Reflection.PropertyInfo =
                obj.GetType.GetProperty(name, Reflection.BindingFlags.Public Or
                                        Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)


            ' Public instance properties are matched while ignoring case, so "content" finds
            ' Content and "items" finds Items.
            If p IsNot Nothing Then
                Return p.GetValue(obj, Nothing)
            Else
                'Check für attached-properties
                Dim dpid As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromName(name, obj.GetType, obj.GetType)
                ' When no such property exists, a dependency property of that name registered for
                ' the object's type is tried instead. The DirectCast requires obj to be a
                ' DependencyObject.
                If dpid IsNot Nothing Then Return DirectCast(obj, DependencyObject).GetValue(dpid.DependencyProperty)
            End If

            Return Nothing
        End Function

#End Region

#Region "Loading"

        ''' <summary>
        ''' Tauscht den aktuellen ViewInhalt des ObjectEditingPanel gegen eine leere Ansicht aus.
        ''' </summary>
        ''' <param name="msg">Info-Meldung</param>
        ''' <remarks></remarks>
        Public Sub ClearView(ByVal msg As String)
            ' The host child is removed and m_CurrentPanel is released. Both caches keep the control.
            If Me.m_CurrentPanel IsNot Nothing Then
                Me.panHost.Children.Remove(Me.m_CurrentPanel)
                Me.m_CurrentPanel.DataContext = Nothing
                Me.m_CurrentPanel = Nothing
                ' Resetting the flag makes the next editable selection go through SetElementEnable
                ' again.
                m_CurrentPanelEnableState = False
            End If

            ' An empty msg just hides the label.
            ShowEditInfo(msg)
        End Sub

        ''' <summary>
        ''' Lässt das EditingPanel zur Elementeditierung variieren.
        ''' </summary>
        ''' <param name="IdSource">Guid des Elements, welches sich zum Eintrag der Objekttype in den Cache bindet</param>
        ''' <param name="IsEditId">true, wenn es sich um die HIDEdit handelt sonst false und es wird als Verweis auf die ObjektGUID gewertet</param>
        ''' <param name="XAML">Fragment-XAML der UserControls, welches die Items beschreibt</param>
        ''' <remarks></remarks>
        Private Function LoadEditingPanel(ByVal IdSource As Guid, ByVal IsEditId As Boolean, ByVal XAML As String) As String
            ' Returns String.Empty on success and the exception message otherwise; ViewElement
            ' shows that message in lblEditInfo.
            Try
                Dim CachedControl As UserControl

                'Elementtyp-Cache ohne neuanschluss
                Dim objCacheItem As EditPanelCacheItem = Nothing
                ' IsEditId selects which cache is consulted and refreshed. The id serves only as a
                ' key; the XAML stored with it decides whether the cached control can be reused.
                If IsEditId Then
                    If Me.m_PanelCacheByEdit.ContainsKey(IdSource) Then
                        objCacheItem = Me.m_PanelCacheByEdit.Item(IdSource)
                    End If
                Else
                    If Me.m_PanelCacheByType.ContainsKey(IdSource) Then
                        objCacheItem = Me.m_PanelCacheByType.Item(IdSource)
                    End If
                End If

                If objCacheItem IsNot Nothing Then
                    'Es liegt ein Schema bereits zwischengespeichert vor
                    'Nun muss abgeglichen werden, ob die XML nicht mehr dieselbige ist
                    'Wenn nicht soll der Cache und das UserControl neu aufgebaut werden
                    If Not objCacheItem.XAML = XAML Then
                        'Beide Caches entsorgen, Panel vom Fenster nehmen, variable abräumen
                        'Es bleibt nur noch einzig das XAML-Schema und damit das Item übrig
                        'welches neu erstellt wird, weshalb die vorherigen Instanzen entfernt werden
                        CleanRegions(XAML)
                        ' CleanRegions runs on the incoming XAML first because a region manager
                        ' rejects a second region of the same name, and the rebuilt control
                        ' registers those names again. The current panel is detached before the
                        ' fresh control is built.
                        If Me.m_CurrentPanel IsNot Nothing Then
                            Me.panHost.Children.Remove(Me.m_CurrentPanel) : Me.m_CurrentPanel.DataContext = Nothing : Me.m_CurrentPanel = Nothing
                        End If
                        CachedControl = CreateControl(XAML)
                    Else
                        'Schema wiederverwenden und gleich einbinden
                        CachedControl = objCacheItem.Control
                    End If
                Else
                    'Schema und Item bsi hierher noch nie was verwandt, also erstellen und zeichnen
                    CachedControl = CreateControl(XAML)

                    ' A new control starts without a DataContext and shows no data until
                    ' DataBindObject or the EditID branch binds it.
                    CachedControl.DataContext = Nothing
                End If

                ' The cache entry is replaced with the current XAML and control even when the
                ' control was reused, so each id maps to exactly one control. Remove on a key that
                ' is not present does nothing.
                If IsEditId Then
                    m_PanelCacheByEdit.Remove(IdSource)
                    m_PanelCacheByEdit.Add(IdSource, New EditPanelCacheItem(IdSource, XAML, CachedControl))
                Else
                    m_PanelCacheByType.Remove(IdSource)
                    m_PanelCacheByType.Add(IdSource, New EditPanelCacheItem(IdSource, XAML, CachedControl))
                End If

                ShowEditInfo(String.Empty)

                'Nur bei Änderung das Control wechseln
                If Not CachedControl Is m_CurrentPanel Then
                    'Vorstufe auf Anzeigen - Einpanelen
                    'Panel vom Fenster nehmen, variable abräumen
                    If Me.m_CurrentPanel IsNot Nothing Then
                        ' Only a different control is swapped in; reselecting an entry that
                        ' resolves to the shown control keeps that control and its bound-object
                        ' map. The previous control's DataContext is cleared so the cached copy no
                        ' longer shows the old row.
                        Me.panHost.Children.Remove(Me.m_CurrentPanel)
                        Me.m_CurrentPanel.DataContext = Nothing
                        Me.m_CurrentPanel = Nothing

                        m_CurrentPanelEnableState = False
                    End If

                    ' A cached control may still be a child of panHost from earlier, so it is
                    ' added only when absent.
                    If Not Me.panHost.Children.Contains(CachedControl) Then
                        Me.panHost.Children.Add(CachedControl)
                    End If

                    Me.m_CurrentPanel = CachedControl

                    If Me.m_BoundObjects Is Nothing Then Me.m_BoundObjects = New Dictionary(Of FrameworkElement, String)
                    ' The map is cleared before the walk because FindDataBindings uses
                    ' Dictionary.Add, which throws for an element already present.
                    Me.m_BoundObjects.Clear()
                    FindDataBindings(CachedControl)
                End If

                Return String.Empty
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Rekursive Iteration über die logische Baumstruktur, um TabControls und
        ''' IDocInterface spezifische Parentbindings zu finden und aufzulösen.
        ''' </summary>
        ''' <param name="dep"></param>
        ''' <remarks></remarks>
        Private Sub SetTabControls(ByVal dep As DependencyObject)
            ' Walks up the logical parents to the root. At each TabItem, the region manager found
            ' for it is cleared and then set again: writing the same value to a dependency
            ' property raises no change, while passing through Nothing produces two real changes.
            Dim Parent As DependencyObject = LogicalTreeHelper.GetParent(dep)
            If TypeOf Parent Is TabItem Then
                Dim Manager As IRegionManager = TORRANORRegionManager.FindRegionManager(Parent)
                RegionManager.SetRegionManager(Parent, Nothing)

                RegionManager.SetRegionManager(Parent, Manager)
            End If

            ' The recursion ends when GetParent returns Nothing at the top of the logical tree.
            If Not Parent Is Nothing Then
                SetTabControls(Parent)
            End If
        End Sub

        ''' <summary>
        ''' Immutable record of a cached layout: the key it was stored under, the XAML it was built
        ''' from, and the control built from that XAML. LoadEditingPanel compares the stored XAML to
        ''' decide whether Control can be reused.
        ''' </summary>
        Public Class EditPanelCacheItem
            Private m_TypeId As Guid
            Private m_XAML As String
            Private m_Control As UserControl

            Public Sub New(ByVal TypeId As Guid, ByVal XAML As String, ByVal Control As UserControl)
                m_TypeId = TypeId
                m_XAML = XAML
                m_Control = Control
            End Sub

            ''' <summary>
            ''' Holds whatever id the entry was cached under, which is an edit id when the entry
            ''' sits in PanelCacheByEdit.
            ''' </summary>
            Public ReadOnly Property TypeId() As Guid
                Get
                    Return Me.m_TypeId
                End Get
            End Property

            Public ReadOnly Property XAML() As String
                Get
                    Return Me.m_XAML
                End Get
            End Property

            Public ReadOnly Property Control() As UserControl
                Get
                    Return Me.m_Control
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Erstellung eines UserControls aus einem XAML Fragment ohne die Rahmendeklaration
        ''' </summary>
        ''' <param name="XAML">Fragment</param>
        ''' <returns>UserControl</returns>
        ''' <remarks></remarks>
        Private Function CreateControl(ByVal XAML As String) As UserControl
            Dim Reader As New System.Windows.Markup.XamlReader
            Tools.FixPrismNamespaces(XAML)
            'aus den Prefixen CORE, CORESRV, PLUGIN die zugehörigen Namespaces ersetzen, damit der Inhalt korrekt geladen wird    
            Dim mem As MemoryStream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(XAML))
            ' XamlReader.Load parses the UTF-8 bytes. A root that is not a UserControl makes the
            ' CType throw, and LoadEditingPanel turns that exception into its error text. The
            ' stream is closed once loading is done.
            Dim ctrl As UserControl = CType(System.Windows.Markup.XamlReader.Load(mem), UserControl)
            mem.Close()
            mem.Dispose()
            Return ctrl
        End Function

        ''' <summary>
        ''' Rekursives Iterrieren durch die Struktur. Wenn eine Dataquelle definiert ist wird diese gesucht (nach unten zeigend)
        ''' </summary>
        ''' <param name="ctrl">UserControl der geladenen XAML-Datei</param>
        ''' <remarks></remarks>
        Private Sub FindDataBindings(ByVal ctrl As Object)
            If TypeOf ctrl Is DependencyObject OrElse TypeOf ctrl Is FrameworkElement OrElse TypeOf ctrl Is FrameworkContentElement Then
                'Alle Controls durchforsten
                Dim res As Object = LogicalTreeHelper.GetChildren(ctrl)
                ' GetChildren yields logical children only, so parts generated by templates are
                ' not visited. Every FrameworkElement whose Tag is a string is recorded, not just
                ' those with SQL tags; RunObjectQueries filters later.
                For Each value In DirectCast(res, IEnumerable)
                    If TypeOf value Is FrameworkElement Then
                        If TypeOf DirectCast(value, FrameworkElement).Tag Is String Then
                            Me.m_BoundObjects.Add(DirectCast(value, FrameworkElement), CStr(DirectCast(value, FrameworkElement).Tag))
                        End If
                    End If

                    ' The recursion goes into every child. Children that are not
                    ' DependencyObjects, such as plain strings, stop at the type check above.
                    FindDataBindings(value)
                Next
            End If
        End Sub

        Private Sub DataBindObject(ByVal Entry As PIDXEntry)
            Dim DataElement As DataRow
            ' NewElement decides between an empty row for the entry and the full stored element.
            If m_NewElement Then
                DataElement = DataElements.SelectEmptyElement(m_ds, m_AppSpace.InfrastructureContainer, Entry)
            Else
                DataElement = DataElements.SelectFullElement(m_ds, m_AppSpace, Entry)
            End If

            ' Clearing Data and IsDirty first means a missing row or panel leaves the view model
            ' empty and clean, not holding the previous entry.
            m_ObjectPanelEditModelView.Data = Nothing
            m_ObjectPanelEditModelView.IsDirty = False

            If Not DataElement Is Nothing AndAlso Not Me.m_CurrentPanel Is Nothing Then
                ' The DataWrapper binding is set once per control. A reused cached control keeps
                ' its binding and simply sees the new Data.
                If m_CurrentPanel.GetBindingExpression(FrameworkElement.DataContextProperty) Is Nothing Then
                    Dim b As New Binding("DataWrapper")
                    b.Source = m_ObjectPanelEditModelView
                    m_CurrentPanel.SetBinding(FrameworkElement.DataContextProperty, b)
                End If

                ' The first row of the table's DefaultView becomes Data, so the selected element
                ' is expected to come first in that view. The SQL tags then run with this row's
                ' values.
                m_ObjectPanelEditModelView.Data = DataElement.Table.DefaultView.Item(0)
                RunObjectQueries(DataElement)
            End If
        End Sub

        ''' <summary>
        ''' Einmaliger Aufruf einer ObjectQuery. Da die NewEDIT für den Start nicht benötigt werden,
        ''' sondern nur benötigt werden, klappt es nur mit ViewID Objektabfragen.
        ''' </summary>
        ''' <param name="Row"></param>
        ''' <remarks></remarks>
        Private Sub RunObjectQueries(ByVal Row As DataRow)
            For Each Element In m_BoundObjects.Keys
                Dim strCommand As String = m_BoundObjects(Element)
                Try
                    ' Only tags starting with "SQL:" run. Substring(4) removes that prefix. A
                    ' failure is logged for that element, and the remaining elements still run.
                    If strCommand Like "SQL:*" Then
                        Dim strSQL As String = strCommand.Substring(4)
                        Dim Params As DbParameter() = Me.GenerateParams(Row)

                        Dim Table As DataTable = m_ds.RunQuery(strSQL, Params)
                        Element.DataContext = Table
                    End If
                Catch ex As Exception
                    ISH.LogHandler.LogError(GetType(ObjectEditingPanel), "Fehler beim Ausführen der Elementabfrage.", ex)
                End Try
            Next
        End Sub


        Private Function GenerateParams(ByVal Row As DataRow) As DbParameter()
            Dim result As New Dictionary(Of String, DbParameter)
            For Each col As DataColumn In Row.Table.Columns
                Dim name As String = col.ColumnName.ToLower

                If Not result.ContainsKey(name) Then
                    'Regel: Keine Leerzeichen bleiben übrig
                    result.Add(name, m_ds.GetNewParameter("@" & name.Replace(" ", "_"), Row(name)))
                End If
            Next

            Return result.Values.ToArray
        End Function


        ''' <summary>
        ''' Removes from the region manager each region whose name appears in a
        ''' RegionManager.RegionName attribute of the XAML, comparing names without regard to case.
        ''' </summary>
        Private Sub CleanRegions(ByVal XAML As String)
            Dim lastIndex As Integer = 0

            ' The search is case-insensitive through ToLower and resumes after the previous
            ' marker. Example: for RegionManager.RegionName="Details", the text between the
            ' opening quote and the next quote is read as details, and a region named Details is
            ' removed.
            While XAML.ToLower.IndexOf("regionmanager.regionname=""", lastIndex) > 0
                lastIndex = XAML.ToLower.IndexOf("regionmanager.regionname=""", lastIndex)
                Dim rName As String = XAML.Substring(lastIndex + "regionmanager.regionname=""".Length, XAML.IndexOf("""", lastIndex + "regionmanager.regionname=""".Length) - (lastIndex + "regionmanager.regionname=""".Length))
                lastIndex = lastIndex + "regionmanager.regionname=""".Length

                rName = rName.ToLower

                For Each region In Me.m_RegionManager.Regions
                    If region.Name.ToLower = rName Then
                        m_RegionManager.Regions.Remove(region.Name)
                        ' Leaving the loop right after the removal keeps the enumeration of
                        ' Regions from continuing over a collection it has just changed.
                        Exit For
                    End If
                Next
            End While
        End Sub

#End Region

#Region "Daten-Command Delegates"

        ''' <summary>
        ''' Runs for every RowChanging on the bound row's table and does nothing while no Data is
        ''' loaded.
        ''' </summary>
        Private Sub OnDataChanged(ByVal sender As System.Object, ByVal e As System.Data.DataRowChangeEventArgs)
            If Not m_ObjectPanelEditModelView.Data Is Nothing Then
                m_ObjectPanelEditModelView.IsDirty = True

                If Not m_ObjectPanelEditModelView.Data.IsEdit Then
                    'Hier wird direkt in Edit gegangen, da es sich um ein in Edit-Element handelt
                    'Dadurch bekommt man die OnCancel()-Funktionallität geschenkt.
                    'Muss genau beobachtet werden.
                    m_ObjectPanelEditModelView.Data.BeginEdit()
                End If

                ' Re-querying here enables Save and Cancel as soon as the first change arrives.
                If RegisterUICommands Then
                    m_AppSpace.GetCommand("TORRANOR_Save").RaiseCanExecuteChanged()
                    m_AppSpace.GetCommand("TORRANOR_Cancel").RaiseCanExecuteChanged()
                Else
                    DirectCast(cmdSave.Command, DelegateCommand(Of SingleEntryCommandParameter)).RaiseCanExecuteChanged()
                    DirectCast(cmdCancel.Command, DelegateCommand(Of SingleEntryCommandParameter)).RaiseCanExecuteChanged()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Joins the column error texts of the current row, one per line. Example: errors "Name
        ''' missing" and "Code too long" give those two lines, with the trailing line break trimmed.
        ''' </summary>
        Private Function GetSaveReason() As String
            Dim msg As String = ""

            'GetColumnsInError() gibt immer das Objekt in der aufrufenden Form zurück
            'Falls sich GetColumnsInError einmal ändert, muss der Code umgeschrieben werden
            For Each dc As DataColumn In m_ObjectPanelEditModelView.Data.Row.GetColumnsInError
                msg = msg & m_ObjectPanelEditModelView.Data.Row.GetColumnError(dc) & vbNewLine
            Next

            Return msg.TrimEnd(vbNewLine.ToCharArray)
        End Function

        ''' <summary>
        ''' Besides answering CanExecute, this colours cmdSave orange and shows the error reasons as
        ''' its tooltip while the row has errors; otherwise it copies cmdCancel's brushes. The
        ''' colour therefore refreshes on each re-query, while availability depends only on the
        ''' dirty flag.
        ''' </summary>
        Private Function OnCanSave() As Boolean
            'Speicher Button
            'Gegen einen orangen Fehler auf der Speicherschaltfläche gebürstet. (Black-Listing Cross Pattern)
            If Not m_ObjectPanelEditModelView Is Nothing AndAlso Not m_ObjectPanelEditModelView.Data Is Nothing AndAlso m_ObjectPanelEditModelView.Data.Row.HasErrors Then
                Me.cmdSave.BorderBrush = Media.Brushes.Orange
                Me.cmdSave.Background = Media.Brushes.Orange
                Me.cmdSave.ToolTip = GetSaveReason()
            Else
                Me.cmdSave.BorderBrush = Me.cmdCancel.BorderBrush
                Me.cmdSave.Background = Me.cmdCancel.Background
                Me.cmdSave.ToolTip = Nothing
            End If


            Return OnSaveCancelCanExecute()
        End Function

        ''' <summary>
        ''' Cancel follows the same dirty-only rule as Save.
        ''' </summary>
        Private Function OnCanCancel() As Boolean
            'Speicher Button
            Return OnSaveCancelCanExecute()
        End Function

        ''' <summary>
        ''' Only the dirty flag counts. IsDirty goes through CBool, and a missing view model gives
        ''' False.
        ''' </summary>
        Private Function OnSaveCancelCanExecute() As Boolean
            If m_ObjectPanelEditModelView IsNot Nothing AndAlso CBool(m_ObjectPanelEditModelView.IsDirty) Then
                Return True
            End If

            Return False
        End Function

#End Region

    End Class
End Namespace
