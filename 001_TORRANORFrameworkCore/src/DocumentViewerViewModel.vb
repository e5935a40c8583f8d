' Backs a WPF document list for the currently selected object. It keeps that object's HID and
' type, the category and word filters, the date filters and the view mode, and reloads the
' document table whenever any of these change. Almost every setter calls FillDocuments, which
' starts one background load through BLL.TaskHelper; if a load is already running, it cancels it,
' and the completion callback then starts a fresh load with the latest state. The selected object
' arrives through OnCommandExecuted, and at construction through a replay of the command history,
' which sets m_CurrentHID before the reload. The DelegateCommands add, edit, delete, copy, paste
' and save documents through the BLL document helpers and re-query CanExecute when the selection
' or key changes.
Imports ISH
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism

Public Class DocumentViewerViewModel
    Inherits ViewModelBase


#Region "Properites"
    ''' <summary>
    ''' Passed to AddDocument and RemoveDocument as the plug-in manager; this class never assigns
    ''' it, so it holds whatever value it starts with.
    ''' </summary>
    Private m_PManager As PlugInLib.PlugInManager
    Private m_AddDocumentCommand As DelegateCommand(Of Object)
    Private m_DeleteDocumentCommand As DelegateCommand(Of Object)
    Private m_EditDocumentCommand As DelegateCommand(Of Object)
    Private m_ExtendedFileCopyCommand As DelegateCommand(Of Object)
#End Region

#Region "Properites"
    Private m_SaveDocumentsCommand As DelegateCommand(Of Object)
    Private m_CommandInsertDocumentFromClipboard As DelegateCommand(Of Object)
    Private m_CommandCopyDocumentToClipboard As DelegateCommand(Of Object)
    ''' <summary>
    ''' Key of the object whose documents are shown. An empty value makes the loader return Nothing,
    ''' so the list stays empty until OnCommandExecuted or the CurrentHID setter supplies a HID.
    ''' </summary>
    Private m_CurrentHID As String
    ''' <summary>
    ''' Type of the current object; GetSelectedDefaultCategoryType uses it to look up a
    ''' type-specific default category for new documents.
    ''' </summary>
    Private m_CurrentPIDXEntryTypeID As Guid
    Private m_FilterCatConfig As String
    Private m_FilterWordConfig As String
    Private m_SelectedItem As Object
    ''' <summary>
    ''' Multi-selection from the grid. Delete, copy and save use it in place of SelectedItem only
    ''' when it holds more than one row; save always uses it.
    ''' </summary>
    Private m_SelectedItems As Object()
    ''' <summary>
    ''' Starts at the moment of construction and is passed unchanged to every SelectDocuments call
    ''' as the expiry cut-off.
    ''' </summary>
    Private m_ExpiredDocumentsDate As Date? = Now
    ''' <summary>
    ''' When non-empty, the viewer works in sub-key mode: documents are queried by this type plus
    ''' Sub_Key_Value instead of by plain HID, and object-selection commands are ignored.
    ''' </summary>
    Private m_Sub_Key_Type As String = String.Empty
    Private m_Sub_Key_Value As String = String.Empty
    Private m_TabHeaderText As String = String.Empty
    Private m_TabHeaderTemplateText As String = String.Empty
    Private m_QueryDocumentsFromSubElements As Boolean = False
    Private m_ShowAuftragDocumentsOnly As Boolean = False
    Private m_ControlId As Guid
    ''' <summary>
    ''' Dispatcher of the constructing thread. The loader uses it to write thumbnail images into
    ''' rows on that thread rather than on the thread running the load.
    ''' </summary>
    Private m_Dispatcher As System.Windows.Threading.Dispatcher
#End Region

#Region "Methodes"

#Region "Properites"
    Private m_Documents As DataTable
    ''' <summary>
    ''' Replacing the table also raises DocumentsView, because that property is derived from the
    ''' table and bindings to it would otherwise keep showing the old view.
    ''' </summary>
    Public Property Documents() As DataTable
        Get
            Return m_Documents
        End Get
        Set(ByVal value As DataTable)
            m_Documents = value
            OnPropertyChanged("Documents")
            OnPropertyChanged("DocumentsView")
        End Set
    End Property
    ''' <summary>
    ''' Exposes the table's DefaultView, so sorting or filtering applied by the grid through this
    ''' view acts on the same view object that any other use of DefaultView sees.
    ''' </summary>
    Public ReadOnly Property DocumentsView() As DataView
        Get
            If m_Documents IsNot Nothing Then
                Return m_Documents.DefaultView
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region

#Region "Properites"
    Private m_Categories As DataTable
    Public Property Categories() As DataTable
        Get
            Return m_Categories
        End Get
        Set(ByVal value As DataTable)
            m_Categories = value
            OnPropertyChanged("Categories")
        End Set
    End Property

    Private m_Words As DataTable
    Public Property Words() As DataTable
        Get
            Return m_Words
        End Get
        Set(ByVal value As DataTable)
            m_Words = value
            OnPropertyChanged("Words")
        End Set
    End Property

    Private m_SelectedCategory As Integer
    ''' <summary>
    ''' Selecting a category rebuilds the word list, which in turn resets SelectedWord to -1 and
    ''' triggers a document reload. Selecting a category therefore always clears the word filter to
    ''' "all".
    ''' </summary>
    Public Property SelectedCategory As Integer
        Get
            Return m_SelectedCategory
        End Get
        Set(value As Integer)
            m_SelectedCategory = value
            FillWords(SelectedCategory)

            ExtendedFileCopyCommand.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedCategory")
        End Set
    End Property

    Private m_SelectedWord As Integer
    ''' <summary>
    ''' Each assignment reloads the documents, even when the value is unchanged, and re-evaluates
    ''' the extended-file-copy command, which needs both a category and a word other than -1.
    ''' </summary>
    Public Property SelectedWord As Integer
        Get
            Return m_SelectedWord
        End Get
        Set(value As Integer)
            m_SelectedWord = value

            FillDocuments()
            ExtendedFileCopyCommand.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedWord")
        End Set
    End Property

    ''' <summary>
    ''' Only "list" and "block" are compared against. Thumbnails are loaded only in block mode, so
    ''' switching the mode reloads the table so that thumbnails are fetched or skipped.
    ''' </summary>
    Private m_ViewMode As String = ViewModeList
    Private Const ViewModeList As String = "list"
    Private Const ViewModeBlock As String = "block"
    Public Property ViewMode As String
        Get
            Return m_ViewMode
        End Get
        Set(value As String)
            ' Assigning the same mode again does nothing, which avoids a redundant reload when a
            ' binding writes the current value back.
            If value <> m_ViewMode Then
                m_ViewMode = value
                FillDocuments()
                OnPropertyChanged("SizeSliderVisible")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Changing the expiry cut-off reloads the documents, because the date is part of every
    ''' SelectDocuments query.
    ''' </summary>
    Public Property ExpiredDocumentsDate As Date?
        Get
            Return m_ExpiredDocumentsDate
        End Get
        Set(value As Date?)
            m_ExpiredDocumentsDate = value
            FillDocuments()
            OnPropertyChanged("ExpiredDocumentsDate")
        End Set
    End Property


    Private m_IsDocumentsLoading As Boolean
    ''' <summary>
    ''' Set to True when a load starts and, in the completion callback, to whether another load is
    ''' still pending, so a chained reload keeps the indicator on.
    ''' </summary>
    Public Property IsDocumentsLoading() As Boolean
        Get
            Return m_IsDocumentsLoading
        End Get
        Set(ByVal value As Boolean)
            m_IsDocumentsLoading = value
            OnPropertyChanged("IsDocumentsLoading")
        End Set
    End Property


#End Region

#Region "Commands"
    Public ReadOnly Property AddDocumentCommand As DelegateCommand(Of Object)
        Get
            Return m_AddDocumentCommand
        End Get
    End Property

    Public ReadOnly Property DeleteDocumentCommand As DelegateCommand(Of Object)
        Get
            Return m_DeleteDocumentCommand
        End Get
    End Property

    Public ReadOnly Property EditDocumentCommand As DelegateCommand(Of Object)
        Get
            Return m_EditDocumentCommand
        End Get
    End Property

    Public ReadOnly Property ExtendedFileCopyCommand As DelegateCommand(Of Object)
        Get
            Return m_ExtendedFileCopyCommand
        End Get
    End Property

    Public ReadOnly Property SaveDocumentsCommand As DelegateCommand(Of Object)
        Get
            Return m_SaveDocumentsCommand
        End Get
    End Property

    ''' <summary>
    ''' Dient zum Einfügen von Files aus der Zwischenablage.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CommandInsertDocumentFromClipboard As DelegateCommand(Of Object)
        Get
            Return m_CommandInsertDocumentFromClipboard
        End Get
    End Property
    Public ReadOnly Property CommandCopyDocumentToClipboard As DelegateCommand(Of Object)
        Get
            Return m_CommandCopyDocumentToClipboard
        End Get
    End Property


    ''' <summary>
    ''' Single-row selection. Changing it re-evaluates delete, edit and copy, whose rules read
    ''' m_SelectedItem; the save command depends only on SelectedItems and is not refreshed here.
    ''' </summary>
    Public Property SelectedItem As Object
        Get
            Return m_SelectedItem
        End Get
        Set(ByVal value As Object)
            m_SelectedItem = value
            m_DeleteDocumentCommand.RaiseCanExecuteChanged()
            m_EditDocumentCommand.RaiseCanExecuteChanged()

            m_CommandCopyDocumentToClipboard.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property SelectedItems As Object()
        Get
            Return m_SelectedItems
        End Get
        Set(ByVal value As Object())
            m_SelectedItems = value
            m_DeleteDocumentCommand.RaiseCanExecuteChanged()
            m_EditDocumentCommand.RaiseCanExecuteChanged()
            m_SaveDocumentsCommand.RaiseCanExecuteChanged()

            m_CommandCopyDocumentToClipboard.RaiseCanExecuteChanged()
        End Set
    End Property

    ''' <summary>
    ''' Fallback category filter used by add and edit only when the region supplies neither a
    ''' category nor a word filter.
    ''' </summary>
    Public Property FilterCatConfig As String
        Get
            Return m_FilterCatConfig
        End Get
        Set(ByVal value As String)
            m_FilterCatConfig = value
        End Set
    End Property


    Public Property FilterWordConfig As String
        Get
            Return m_FilterWordConfig
        End Get
        Set(ByVal value As String)
            m_FilterWordConfig = value
        End Set
    End Property

    Private _DefaultDocumentWords As List(Of DocumentWord)
    ''' <summary>
    ''' Category/word pairs built by FillDefaultDocumentWords, filtered by the region's DOC_WORDS
    ''' setting; a DocumentWord passed to the add command presets the dialog from one of these.
    ''' </summary>
    Public Property DefaultDocumentWords() As List(Of DocumentWord)
        Get
            Return Me._DefaultDocumentWords
        End Get
        Set(ByVal value As List(Of DocumentWord))
            Me._DefaultDocumentWords = value
        End Set
    End Property

#End Region

    Public Overloads Overrides Property View As System.Windows.DependencyObject
        Get
            Return MyBase.View
        End Get
        Set(value As System.Windows.DependencyObject)
            MyBase.View = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the sub-key type switches between HID queries and sub-key queries, so the documents
    ''' are reloaded.
    ''' </summary>
    Public Property Sub_Key_Type As String
        Get
            Return m_Sub_Key_Type
        End Get
        Set(ByVal value As String)
            m_Sub_Key_Type = value
            FillDocuments()
            OnPropertyChanged("Sub_Key_Type")
        End Set
    End Property


    ''' <summary>
    ''' Besides reloading, this re-evaluates the add command, because in sub-key mode adding is
    ''' allowed only once a value is present.
    ''' </summary>
    Public Property Sub_Key_Value As String
        Get
            Return m_Sub_Key_Value
        End Get
        Set(ByVal value As String)
            m_Sub_Key_Value = value
            FillDocuments()
            m_AddDocumentCommand.RaiseCanExecuteChanged()
            OnPropertyChanged("Sub_Key_Value")
        End Set
    End Property

    Private _Sub_Key_Additional_Values As List(Of String)
    ''' <summary>
    ''' Extra sub-key values that are queried together with Sub_Key_Value; each one is quoted and
    ''' escaped in the loader, and a Nothing entry is treated as an empty string.
    ''' </summary>
    Property Sub_Key_Additional_Values As List(Of String)
        Get
            Return Me._Sub_Key_Additional_Values
        End Get
        Set(value As List(Of String))
            Me._Sub_Key_Additional_Values = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the HID directly does not reload the documents or refresh any command; the caller
    ''' must call FillDocuments afterwards.
    ''' </summary>
    Public Property CurrentHID As String
        Get
            Return m_CurrentHID
        End Get
        Set(ByVal value As String)
            m_CurrentHID = value
        End Set
    End Property

    Public Property CurrentPIDXEntryTypeUID As Guid
        Get
            Return m_CurrentPIDXEntryTypeID
        End Get
        Set(value As Guid)
            m_CurrentPIDXEntryTypeID = value
        End Set
    End Property
    Public Property TabHeaderTemplateText As String
        Get
            Return m_TabHeaderTemplateText
        End Get
        Set(value As String)
            m_TabHeaderTemplateText = value
            OnPropertyChanged("TabHeaderTemplateText")
        End Set
    End Property

    Public Property TabHeaderText As String
        Get
            Return m_TabHeaderText
        End Get
        Set(value As String)
            m_TabHeaderText = value
            OnPropertyChanged("TabHeaderText")
        End Set
    End Property

    ''' <summary>
    ''' True for any mode other than "list", compared case-insensitively. The private setter exists
    ''' only so a binding can be declared, and it throws if anything assigns it.
    ''' </summary>
    Public Property SizeSliderVisible As Boolean
        Get
            Return m_ViewMode.ToLower <> ViewModeList
        End Get
        Private Set(value As Boolean)
            Throw New InvalidOperationException()
        End Set
    End Property

    ''' <summary>
    ''' Resolves the region that hosts the view and maps it to a region id. It returns an empty
    ''' string when there is no view or the view is not in a named region, which disables every
    ''' region parameter below.
    ''' </summary>
    Private ReadOnly Property RegionId() As String
        Get
            If Not View Is Nothing Then
                Dim regionName As String = TORRANORRegionManager.FindRegionName(View)
                If regionName IsNot Nothing Then
                    Return TORRANORRegionHandler.GetRegionId(regionName)
                End If
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Semicolon-separated category filter from the region parameter DOC_CATEGORIES for this
    ''' application space; empty when no region id is known.
    ''' </summary>
    Private ReadOnly Property FilterCats As String
        Get
            If Me.RegionId <> String.Empty Then
                Return DataRegions.SelectRegionParameter(m_ds, Me.RegionId, "DOC_CATEGORIES", m_AppSpace.Id)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Word filter from the region parameter DOC_WORDS. FillDefaultDocumentWords splits it on ";"
    ''' and matches each entry against "CategoryId,WordId".
    ''' </summary>
    Private ReadOnly Property FilterWords As String
        Get
            If Me.RegionId <> String.Empty Then
                Return DataRegions.SelectRegionParameter(m_ds, Me.RegionId, "DOC_WORDS", m_AppSpace.Id)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Parses DOC_DEFAULTCATEGORY for the region; a missing region, a missing value or a
    ''' non-numeric value all yield 0, which OnAddDocument treats as "no default".
    ''' </summary>
    Private ReadOnly Property DefaultCategory As Integer
        Get
            Dim category As Integer = 0
            If Me.RegionId <> String.Empty AndAlso
                Integer.TryParse(DataRegions.SelectRegionParameter(m_ds, Me.RegionId, "DOC_DEFAULTCATEGORY", m_AppSpace.Id), category) Then
                Return category
            End If
            Return category
        End Get
    End Property

    ''' <summary>
    ''' Reads the type-specific default "category;word" string for the current HID, walking up the
    ''' parent chain if the current type has no setting; returns "" without a region id.
    ''' </summary>
    Private ReadOnly Property SelectedDefaultCategoryType As String
        Get
            Dim regionCategoryType As String = ""
            If Me.RegionId <> String.Empty Then
                Dim hid As HID = New HID(CurrentHID)
                If Not hid Is Nothing Then
                    regionCategoryType = GetSelectedDefaultCategoryType(hid, m_CurrentPIDXEntryTypeID)
                End If
                Return regionCategoryType
            Else
                Return regionCategoryType
            End If
        End Get
    End Property

    Public Property OpenInEditMode As Boolean = False

    ''' <summary>
    ''' Switching between "this element only" and "this element and its sub-elements" reloads the
    ''' documents only on a real change, but always raises PropertyChanged.
    ''' </summary>
    Public Property QueryDocumentsFromSubElements As Boolean
        Get
            Return m_QueryDocumentsFromSubElements
        End Get
        Set(ByVal value As Boolean)
            If value <> m_QueryDocumentsFromSubElements Then
                m_QueryDocumentsFromSubElements = value
                FillDocuments()
            End If
            OnPropertyChanged("QueryDocumentsFromSubElements")
        End Set
    End Property

    ''' <summary>
    ''' When True, the loader skips the regular document query and shows only the documents returned
    ''' by SelectATVDocuments.
    ''' </summary>
    Public Property ShowAuftragDocumentsOnly As Boolean
        Get
            Return m_ShowAuftragDocumentsOnly
        End Get
        Set(ByVal value As Boolean)
            If value <> m_ShowAuftragDocumentsOnly Then
                m_ShowAuftragDocumentsOnly = value
                FillDocuments()
            End If
            OnPropertyChanged("ShowAuftragDocumentsOnly")
        End Set
    End Property

    ''' <summary>
    ''' Recursive lookup. For example, if type T of the current HID has no
    ''' DOC_SELECTEDDEFAULTCATEGORYTYPE entry but the parent element's type has "3;7", the parent's
    ''' value is returned. Recursion stops at the first non-empty value, at a HID without a parent,
    ''' or when the parent element cannot be loaded.
    ''' </summary>
    Private Function GetSelectedDefaultCategoryType(ByVal hid As HID, typeUid As Guid) As String
        Dim regionCategoryType As String = DataRegions.SelectRegionParameter(m_ds, Me.RegionId, "DOC_SELECTEDDEFAULTCATEGORYTYPE", m_AppSpace.Id, typeUid.ToString())
        If regionCategoryType = String.Empty AndAlso Not hid.Parent Is Nothing Then
            Dim element As PIDXEntry = DataElements.SelectElement(m_ds, hid.Parent, "")
            If Not element Is Nothing Then
                regionCategoryType = GetSelectedDefaultCategoryType(element.HID, element.TypeId)
            End If
        End If
        Return regionCategoryType
    End Function

#End Region

#Region "Constructor"
    ''' <summary>
    ''' The commands must be created before FillCategories runs, because the category and word
    ''' setters call RaiseCanExecuteChanged on them and OnCommandExecuted refreshes them. Any
    ''' exception during setup is shown to the user and leaves the view model partly initialised.
    ''' </summary>
    Sub New(ByVal container As Unity.IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        m_ControlId = Guid.NewGuid()
        m_Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
        Try
            'Doclist
            m_AddDocumentCommand = New DelegateCommand(Of Object)(AddressOf OnAddDocument, AddressOf OnCanAddDocument)
            m_DeleteDocumentCommand = New DelegateCommand(Of Object)(AddressOf OnDeleteDocument, AddressOf OnCanDeleteDocument)
            m_EditDocumentCommand = New DelegateCommand(Of Object)(AddressOf OnEditDocument, AddressOf OnCanEditDocument)
            m_ExtendedFileCopyCommand = New DelegateCommand(Of Object)(AddressOf OnExtendedFileCopy, AddressOf OnCanExtendedFileCopyt)
            m_SaveDocumentsCommand = New DelegateCommand(Of Object)(AddressOf OnSaveDocuments, AddressOf OnCanSaveDocuments)
            m_CommandInsertDocumentFromClipboard = New DelegateCommand(Of Object)(AddressOf OnInsertDocumentFromClipboard, AddressOf OnCanInsertDocumentFromClipboard)
            m_CommandCopyDocumentToClipboard = New DelegateCommand(Of Object)(AddressOf OnCopyDocumentToClipboard, AddressOf OnCanCopyDocumentToClipboard)

            'Set Default Datas
            FillCategories()
            ' Replays the first remembered object-edit command, so a newly opened viewer
            ' immediately shows the documents of the object already being edited.
            FindLastEditCommand()

            FillDefaultDocumentWords()

            'Einstellungen laden
            Dim sOpenInEditMode As String = DataSettings.SelectSetting(ds, "DOCVIEWER", "DOC_OPENINEDITMODE", appSpace.Id)
            ' Only the setting text "true", in any casing, enables edit mode; any other value
            ' opens documents read-only.
            Me.OpenInEditMode = sOpenInEditMode.ToLower = "true"

        Catch ex As Exception
            LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim laden der Dokumentenübersicht.", ex)
        End Try
    End Sub
#End Region

#Region "Commandhandling"
    ''' <summary>
    ''' Tracks object selection in the application. A viewer in sub-key mode returns early and keeps
    ''' its HID, and template regions do not follow object edits but clear their table when
    ''' templates are shown.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        Try
            MyBase.OnCommandExecuted(e)
            If Me.Sub_Key_Type <> String.Empty Then
                Return
            End If

            Select Case e.Command.Name
                Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                    If Not IsTemplateRegion Then
                        If Not e.Param Is Nothing AndAlso TypeOf e.Param Is SingleEntryCommandParameter Then
                            Dim sParam As SingleEntryCommandParameter = CType(e.Param, SingleEntryCommandParameter)
                            ' For view entries the OriginalHID takes precedence, so documents are
                            ' attached to and read from the underlying element rather than the
                            ' view's own HID.
                            If TypeOf sParam.PIDXEntry Is PIDXViewEntry AndAlso CType(sParam.PIDXEntry, PIDXViewEntry).OriginalHID <> String.Empty Then
                                m_CurrentHID = CType(sParam.PIDXEntry, PIDXViewEntry).OriginalHID
                            Else
                                m_CurrentHID = sParam.HID
                            End If
                            m_CurrentPIDXEntryTypeID = sParam.PIDXEntry.TypeId
                        Else
                            ' A command without a single-entry parameter clears the current
                            ' object; the following reload then yields no documents.
                            m_CurrentHID = String.Empty
                            m_CurrentPIDXEntryTypeID = Guid.Empty
                        End If
                        FillDocuments()
                    End If
                    ' This guard covers a call that arrives before the constructor has created the
                    ' commands.
                    If m_AddDocumentCommand IsNot Nothing Then
                        m_AddDocumentCommand.RaiseCanExecuteChanged()
                        m_DeleteDocumentCommand.RaiseCanExecuteChanged()
                        m_EditDocumentCommand.RaiseCanExecuteChanged()
                        m_SaveDocumentsCommand.RaiseCanExecuteChanged()
                        m_CommandCopyDocumentToClipboard.RaiseCanExecuteChanged()
                    End If

                Case "TORRANOR_ShowTemplates", "TORRANOR_EditTemplates"
                    If IsTemplateRegion Then
                        Documents = Nothing
                    End If

            End Select
        Catch ex As Exception
            LogHandler.LogError(GetType(DocumentViewerViewModel), "OnCommandExecuted", ex)
        End Try
    End Sub
#End Region

#Region "Dateitr Commands"
    Private m_FilterDates As Boolean = False
    Public Property FilterDates As Boolean
        Get
            Return m_FilterDates
        End Get
        Set(value As Boolean)
            m_FilterDates = value
            OnPropertyChanged("FilterDates")
        End Set
    End Property

    ''' <summary>
    ''' The date filter window defaults to one year back through tomorrow; it is applied to queries
    ''' only while FilterDates is True.
    ''' </summary>
    Private m_FilterDateFrom As Date? = Now.AddYears(-1)
    Private m_FilterDateTo As Date? = Now.AddDays(1)


    ''' <summary>
    ''' Created without a CanExecute delegate, so the date filter command is always executable,
    ''' including in template regions.
    ''' </summary>
    Private m_CommandDateFilter As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnDateFilter)
    Public ReadOnly Property CommandDateFilter As DelegateCommand(Of Object)
        Get
            Return m_CommandDateFilter
        End Get
    End Property

    ''' <summary>
    ''' Pre-fills the date dialog with the current range and switch. The range, switch and reload
    ''' are applied only when the dialog returns OK; cancelling keeps the previous filter.
    ''' </summary>
    Private Sub OnDateFilter(param As Object)
        Try
            Dim fDate As New BLL.FDate()
            fDate.datVon.Value = m_FilterDateFrom.Value
            fDate.datTo.Value = m_FilterDateTo.Value
            fDate.chkEnable.Checked = Me.FilterDates
            fDate.chkEnable.Visible = True

            If fDate.ShowDialog() = Windows.Forms.DialogResult.OK Then
                m_FilterDateFrom = fDate.datVon.Value
                m_FilterDateTo = fDate.datTo.Value
                Me.FilterDates = fDate.chkEnable.Checked
                FillDocuments()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim Datumsfilter!", ex)
        End Try
    End Sub

#End Region

#Region "Commandfunctions"
    ''' <summary>
    ''' Adds one document for the current HID. Region and config settings provide filters and
    ''' defaults, the parameter can preset a file or a category/word pair, and the chosen document
    ''' is stored under the application space's document root in a folder derived from the HID.
    ''' </summary>
    Private Sub OnAddDocument(ByVal param As Object)
        Dim doc As BLL.Documents.Document = Nothing
        Try
            Dim cats As String = Me.FilterCats
            Dim words As String = Me.FilterWords
            Dim regionDefaultCategory As Integer = Me.DefaultCategory
            Dim regionDefaultCategoryType As String = Me.SelectedDefaultCategoryType

            Dim defaultCategoryId As Integer = 0
            Dim defaultWordId As Integer = 0
            ' The type-specific default is "category;word". For example, "12;34" preselects
            ' category 12 and word 34, and "5" preselects only category 5. A non-numeric part
            ' makes CInt throw, which ends in the error message below.
            If regionDefaultCategoryType <> "" Then
                Dim splittedRegionCategoryType() As String = regionDefaultCategoryType.Split(";"c)
                If splittedRegionCategoryType.Length > 0 Then
                    defaultCategoryId = CInt(splittedRegionCategoryType(0))
                End If
                If splittedRegionCategoryType.Length > 1 Then
                    defaultWordId = CInt(splittedRegionCategoryType(1))
                End If
            End If
            ' The region's plain default category applies only when the type-specific setting gave
            ' no category.
            If defaultCategoryId = 0 Then
                defaultCategoryId = regionDefaultCategory
            End If
            ' Region filters take precedence. The config filters are used only when the region
            ' supplies neither, and then both of them are taken together.
            If cats = String.Empty AndAlso words = String.Empty Then
                If Me.FilterCatConfig <> String.Empty OrElse
                        Me.FilterWordConfig <> String.Empty Then
                    cats = Me.FilterCatConfig
                    words = Me.FilterWordConfig
                End If
            End If

            Dim dres As Windows.Forms.DialogResult = Windows.Forms.DialogResult.Abort

            ''AddDocumentDialog 
            Dim dialog As New BLL.Documents.FDocAdd(m_ds, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser, cats, words, "")
            If defaultCategoryId > 0 Then dialog.SelectedCategory = defaultCategoryId
            If defaultWordId > 0 Then dialog.SelectedWord = defaultWordId
            ' A string parameter, such as a dropped file path, opens the dialog only if that file
            ' exists; otherwise dres stays Abort and nothing is added.
            If TypeOf param Is String Then
                If IO.File.Exists(param) Then
                    dialog.DocumentFileName = param
                    dialog.DocumentDescription = IO.Path.GetFileNameWithoutExtension(param)
                    dialog.DocumentName = IO.Path.GetFileNameWithoutExtension(param)
                    dres = dialog.ShowDialog()
                End If
            ElseIf TypeOf param Is DocumentWord Then
                Dim docword As DocumentWord = CType(param, DocumentWord)
                If docword.File <> String.Empty AndAlso IO.File.Exists(docword.File) Then
                    dialog.DocumentFileName = docword.File
                    dialog.DocumentDescription = IO.Path.GetFileNameWithoutExtension(docword.File)
                    dialog.DocumentName = IO.Path.GetFileNameWithoutExtension(docword.File)
                    dialog.SelectedCategory = docword.CategoryId
                    dialog.SelectedWord = docword.WordId
                    dres = dialog.ShowDialog()
                Else
                    dialog.SelectedCategory = docword.CategoryId
                    dialog.SelectedWord = docword.WordId
                    dres = dialog.ShowDialog()
                End If
            Else
                dres = dialog.ShowDialog()
            End If

            If dres = Windows.Forms.DialogResult.OK Then
                doc = dialog.Document
                ' For this sub-key type the document's data type is set to PIDX_UID, so its
                ' sub-key value is stored as that data type.
                If Me.Sub_Key_Type = "TORRANOR_WI_MT_ASSIGN_ID_PIDXUID" Then
                    doc.DataType = BLL.Documents.DocumentHelper.DocumentDataType.PIDX_UID
                End If
                doc.AppSpaceUid = m_AppSpace.Id.ToString
                doc.KeyType = BLL.Documents.DocumentHelper.DocumentKeyType.HID
                doc.Key = Me.m_CurrentHID
                doc.Sub_Key_Type = Me.Sub_Key_Type
                doc.Sub_Key_Value = Me.Sub_Key_Value

                ' The HID's dash-separated parts become nested folders. For example, "A-B-C" turns
                ' into A\B\C under DocumentRootFolder on Windows, and any character that is
                ' invalid in a path is replaced by "_".
                Dim rootFolder As String = Me.m_CurrentHID.Replace("-", IO.Path.DirectorySeparatorChar)
                For Each ligal As Char In IO.Path.GetInvalidPathChars()
                    If rootFolder.Contains(ligal) Then
                        rootFolder = rootFolder.Replace(ligal, "_"c)
                    End If
                Next
                doc.RootFolder = IO.Path.Combine(m_AppSpace.DocumentRootFolder, rootFolder)
                'Insert into DB and into File-System
                BLL.Documents.DocumentHelper.AddDocument(doc, m_ds, m_PManager, m_AppSpace.SecurityProvider.UID)
                FillDocuments()
            End If
        Catch ex As Exception
            ' When the document was already taken from the dialog, its XML form is added to the
            ' error text to show what was being stored.
            If Not doc Is Nothing Then
                LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim hinzufügen eines Dokuments." & ControlChars.NewLine & ex.Message & ControlChars.NewLine & doc.ToXmlString(), ex)
            Else
                LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim hinzufügen eines Dokuments." & ControlChars.NewLine & ex.Message, ex)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Adding is refused in template regions and in sub-key mode without a value. Otherwise both
    ''' the application-wide Documents_Add command and the per-HID security check must allow it.
    ''' </summary>
    Private Function OnCanAddDocument(ByVal param As Object) As Boolean
        If IsTemplateRegion Then
            Return False
        End If

        If Me.Sub_Key_Type <> String.Empty AndAlso
                Me.Sub_Key_Value = String.Empty Then
            Return False
        Else
            If Not m_AppSpace.GetCommand("Documents_Add").CanExecute(Nothing) Then
                Return False
            End If

            If Not m_AppSpace.SecurityProvider.IsCommandAviable("Documents_Add", m_CurrentHID) Then
                Return False
            End If

            Return True
        End If
    End Function
    ''' <summary>
    ''' Opens the selected row by its ID column. In edit mode the same rules as the edit command
    ''' apply, and a blocked row shows an information box instead of opening.
    ''' </summary>
    Friend Sub OnOpenDocument()
        Try
            If Not Me.SelectedItem Is Nothing Then
                If OpenInEditMode Then
                    If IsDocumentEditOrDeleteable(m_SelectedItem, "Documents_Edit") Then
                        BLL.Documents.DocumentHelper.OpenDocumentForEdit(SelectedItem("ID"), m_ds)
                    Else
                        MsgBox("Dieses Dokument kann nicht bearbeitet werden da es sich um ein vererbtes oder Auftragsdokument handelt.", MsgBoxStyle.Information, "Dokument bearbeiten...")
                    End If
                Else
                    BLL.Documents.DocumentHelper.OpenDocument(SelectedItem("ID"), m_ds)
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim Öffnen des Dokuments.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Collects the rows to delete, using the multi-selection only when it holds more than one row,
    ''' and asks once for all of them. Rows marked IsAssign lose only their assignment (AssignId);
    ''' other rows remove the document itself by ID.
    ''' </summary>
    Private Sub OnDeleteDocument(ByVal param As Object)
        Try
            Dim selectedRowViews As New Generic.List(Of DataRowView)
            If Me.m_SelectedItems IsNot Nothing AndAlso
                    Me.m_SelectedItems.Length > 1 Then
                For Each objValue As Object In Me.m_SelectedItems
                    selectedRowViews.Add(CType(objValue, DataRowView))
                Next
            Else
                selectedRowViews.Add(CType(Me.SelectedItem, DataRowView))
            End If
            ' The confirmation text uses the plural form when more than one row is affected.
            Dim msgCaption As String = If(selectedRowViews.Count > 1, "Wollen Sie die Dokumente/Verweise wirklich löschen?", "Wollen Sie das Dokument/Verweis wirklich löschen?")

            If MsgBox(msgCaption, MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Dokumente löschen...") = MsgBoxResult.Yes Then
                For Each rowView As DataRowView In selectedRowViews
                    If CType(rowView("IsAssign"), Boolean) = True Then
                        BLL.FMDocuments.DeleteDocumentAssign(m_ds, CType(rowView("AssignId"), Integer))
                    Else
                        BLL.Documents.DocumentHelper.RemoveDocument(m_ds, CType(rowView("ID"), Integer), m_PManager)
                    End If
                Next
                FillDocuments()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim löschen des Dokuments." & ControlChars.NewLine & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' For a multi-selection every row must pass; the loop stops at the first row that is blocked.
    ''' With no selection at all the result stays False.
    ''' </summary>
    Private Function OnCanDeleteDocument() As Boolean
        If Not m_AppSpace.GetCommand("Documents_Delete").CanExecute(Nothing) Then
            Return False
        End If

        If IsTemplateRegion Then Return False

        Dim result As Boolean = False
        If Me.m_SelectedItems IsNot Nothing AndAlso
                Me.m_SelectedItems.Length > 1 Then
            result = True
            For Each objValue As Object In Me.m_SelectedItems
                result = IsDocumentEditOrDeleteable(objValue, "Documents_Delete")
                If Not result Then
                    Exit For
                End If
            Next
        Else
            If Not Me.m_SelectedItem Is Nothing Then
                result = IsDocumentEditOrDeleteable(m_SelectedItem, "Documents_Delete")
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Loads the selected document by ID, lets the user edit it in the same dialog used for adding
    ''' with the same filter fallback, saves it under the current user's ID on OK and reloads the
    ''' list.
    ''' </summary>
    Private Sub OnEditDocument(ByVal param As Object)
        Dim cats As String = Me.FilterCats
        Dim words As String = Me.FilterWords

        If cats = String.Empty AndAlso words = String.Empty Then
            If Me.FilterCatConfig <> String.Empty OrElse
                    Me.FilterWordConfig <> String.Empty Then
                cats = Me.FilterCatConfig
                words = Me.FilterWordConfig
            End If
        End If

        Dim dialog As New BLL.Documents.FDocAdd(m_ds, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser, cats, words, "")
        Dim doc As BLL.Documents.Document = BLL.FMDocuments.SelectDocument(m_ds, m_SelectedItem("ID"))

        ' Den Pfad in doc.DestFile für Anzeigezwecke hinterlegen.
        doc.DestFile = SelectedItem("Path")

        dialog.Document = doc
        If dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            BLL.FMDocuments.UpdateDocument(m_ds, dialog.Document, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            FillDocuments()
        End If
    End Sub
    ''' <summary>
    ''' Editing works on the single selected row only and follows the same row rules as deleting.
    ''' </summary>
    Private Function OnCanEditDocument(ByVal param As Object)
        If Not m_AppSpace.GetCommand("Documents_Edit").CanExecute(Nothing) Then
            Return False
        End If

        If IsTemplateRegion Then Return False

        Dim result As Boolean = False
        If Not m_SelectedItem Is Nothing Then
            result = IsDocumentEditOrDeleteable(m_SelectedItem, "Documents_Edit")
        End If
        Return result
    End Function
    ''' <summary>
    ''' A row is blocked when its CategoryId is 2001, when its Zuweisungsart is "vererbt"
    ''' (inherited), or when the security provider denies the command for the row's HID. The
    ''' null-conditional access lets a missing HID value reach the security check as Nothing.
    ''' </summary>
    Private Function IsDocumentEditOrDeleteable(docRow As DataRowView, command As String) As Boolean
        Dim result As Boolean = True

        If docRow("CategoryId") = 2001 Then result = False
        If docRow("Zuweisungsart").ToString.ToLower = "vererbt" Then result = False

        If Not AppSpace.SecurityProvider.IsCommandAviable(command, docRow?("HID")?.ToString) Then
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Enabled as soon as anything is selected; unlike delete and edit, it applies no category,
    ''' inheritance or security rule.
    ''' </summary>
    Private Function OnCanCopyDocumentToClipboard(ByVal param As Object) As Boolean
        Return Me.m_SelectedItem IsNot Nothing OrElse
               (Me.m_SelectedItems IsNot Nothing AndAlso m_SelectedItems.Count > 0)
    End Function
    ''' <summary>
    ''' Puts the selected documents on the current user's document clipboard by ID, using the same
    ''' selection rule as delete. A document is inserted only when the exists-check returns 0, so
    ''' copying twice does not duplicate entries.
    ''' </summary>
    Private Sub OnCopyDocumentToClipboard(ByVal param As Object)
        Try
            Dim userId As Integer = PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID

            Dim selectedRowViews As New Generic.List(Of DataRowView)

            If Me.m_SelectedItems IsNot Nothing AndAlso
                    Me.m_SelectedItems.Length > 1 Then
                For Each objValue As Object In Me.m_SelectedItems
                    selectedRowViews.Add(CType(objValue, DataRowView))
                Next
            Else
                selectedRowViews.Add(CType(Me.SelectedItem, DataRowView))
            End If

            For Each rowView As DataRowView In selectedRowViews
                If BLL.FMDocuments.ExistsDocumentInClipboard(m_ds, CType(rowView("ID"), Integer), userId) = 0 Then
                    BLL.FMDocuments.InsertDocumentToClipboard(m_ds, CType(rowView("ID"), Integer), userId)
                End If
            Next
            LogHandler.ShowInfo(GetType(DocumentViewerViewModel),
                                   "Dokumente wurden erfolgreich in die Zwischenablage übernommen.",
                                   "Dokumente...")
        Catch ex As Exception
            LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim hinzufügen der Dokumente zur Zwischenablage.", ex)
        End Try
    End Sub

    Private Function OnCanInsertDocumentFromClipboard(ByVal param As Object) As Boolean
        'Derweil gleiche Bedingungen wie beim hinzufügen von Dokumenten 
        Return OnCanAddDocument(param)
    End Function
    ''' <summary>
    ''' Shows the user's clipboard documents and assigns each chosen one to the current HID as a
    ''' reference, inserting only when no identical assignment exists. The first document whose key
    ''' is not assigned to this module stops the whole loop: assignments already made stay, and the
    ''' list is not reloaded.
    ''' </summary>
    Private Sub OnInsertDocumentFromClipboard(ByVal param As Object)
        Try
            Dim userId As Integer = PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
            Using dClip As New BLL.FDocClip(m_ds, userId)
                If dClip.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    For Each docId As Integer In dClip.SelectedDocIds
                        Dim selectedDoc As BLL.Documents.Document = BLL.FMDocuments.SelectDocument(m_ds, docId)
                        If Not AppSpace.SecurityProvider.IsHidAssigned(selectedDoc.Key) Then
                            Windows.MessageBox.Show($"Das ausgewählte Dokument ""{selectedDoc.Bezeichnung}"" kann in diesem Modul nicht zugewiesen werden.", "Zuweisung nicht möglich", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Information)
                            Return
                        End If

                        Dim assign As New ISH.BLL.Documents.DocumentAssign()
                        assign.DocId = docId
                        assign.AssignType = BLL.Documents.DocumentAssignType.HID
                        assign.AssignKey = m_CurrentHID
                        If BLL.FMDocuments.ExistsDocumentAssign(m_ds, assign) = 0 Then
                            BLL.FMDocuments.InsertDocumentAssign(m_ds, assign, userId)
                        End If
                    Next
                    FillDocuments()
                End If
            End Using
        Catch ex As Exception
            LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim hinzufügen eines Dokumentenverweises." & ControlChars.NewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a shortcut (.lnk) to the chosen folder, stores it as a document of the current HID
    ''' under the selected category and word, reloads the list and then deletes the local shortcut
    ''' file. For example, the folder C:\Data\Proj gives the name "Proj" and the file
    ''' C:\Data\Proj\Proj.lnk.
    ''' </summary>
    Private Sub OnExtendedFileCopy(ByVal param As Object)
        Try
            Dim fileCopyViewModel = New FExtendedFileCopy()
            If fileCopyViewModel.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim destPath As String = fileCopyViewModel.ExtendedFileCopy.ZielOrdner
                ' The folder's last segment is treated like a file name, so a folder such as
                ' "v1.2" yields the name "v1".
                Dim fileName As String = IO.Path.GetFileNameWithoutExtension(destPath)
                Dim shortcutFile As String = IO.Path.Combine(destPath, fileName) & ".lnk"
                If IO.Directory.Exists(destPath) Then
                    If ExtendedFileCopy.CreateShortcut(destPath, destPath, fileName, destPath) Then
                        Dim doc As New BLL.Documents.Document
                        doc.Category = Me.SelectedCategory
                        doc.Word = Me.SelectedWord
                        doc.SourceFile = shortcutFile
                        doc.Name = fileName
                        doc.KeyType = BLL.Documents.DocumentHelper.DocumentKeyType.HID
                        doc.Key = Me.m_CurrentHID
                        ' Unlike OnAddDocument, the HID-derived folder here is not cleaned of
                        ' invalid path characters.
                        doc.RootFolder = IO.Path.Combine(m_AppSpace.DocumentRootFolder, Me.m_CurrentHID.Replace("-", IO.Path.DirectorySeparatorChar))
                        doc.Kurzinfo = ""

                        BLL.Documents.DocumentHelper.AddDocument(doc, m_ds, m_PManager, m_AppSpace.SecurityProvider.UID)
                        Me.FillDocuments()
                        If IO.File.Exists(shortcutFile) Then
                            IO.File.Delete(shortcutFile)
                        End If
                    Else
                        MsgBox("Die Datei """ & shortcutFile & """ konnte nicht erstellt werden!", MsgBoxStyle.Information)
                    End If
                Else
                    MsgBox("Der Ordner """ & destPath & """ existiert nicht!", MsgBoxStyle.Information)
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim Kopieren der Daten." & ControlChars.NewLine & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Requires a concrete category and word, since both are written into the new document; -1
    ''' means "all" in the selection lists.
    ''' </summary>
    Private Function OnCanExtendedFileCopyt(ByVal param As Object)
        If IsTemplateRegion Then Return False

        Return Not Me.SelectedCategory = -1 And Not Me.SelectedWord = -1
    End Function

    Private Sub OnSaveDocuments(ByVal param As Object)
        Try
            ' Collects the ID column of every selected row; the command is enabled only when at
            ' least one row is selected.
            Dim list As List(Of Integer) = (From tDoc As DataRowView In m_SelectedItems Select CInt(tDoc("ID"))).ToList
            If BLL.Documents.DocumentHelper.SaveDocument(m_ds, list) Then
                MsgBox("Die Dokumente wurden erfolgreich gespeichert.", MsgBoxStyle.Information, "Dokumente speichern...")
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim Speichern der Dokumente", ex)
        End Try
    End Sub
    Private Function OnCanSaveDocuments(ByVal param As Object) As Boolean
        If Not m_SelectedItems Is Nothing AndAlso
                m_SelectedItems.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Create View"
    ''' <summary>
    ''' The loop stops at the first TORRANOR_Object_Edit entry in the order the command history
    ''' enumerates, and only that one is replayed.
    ''' </summary>
    Private Sub FindLastEditCommand()
        For Each kvp As KeyValuePair(Of String, Object) In m_AppSpace.CommandHistory
            If kvp.Key = "TORRANOR_Object_Edit" Then
                OnCommandExecuted(New Events.CommandExecutedEventArgs(kvp.Value, m_AppSpace.GetCommand(kvp.Key)))
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Prepends a synthetic "all categories" row with ID -1 and selects it. This cascades through
    ''' FillWords and SelectedWord into a document reload.
    ''' </summary>
    Private Sub FillCategories()
        Dim cats As DataTable = DataDocuments.SelectCategories(m_ds)
        Dim newRow As DataRow = cats.NewRow
        newRow("CategoryID") = -1
        newRow("Category") = "Alle Kategorien"
        cats.Rows.InsertAt(newRow, 0)
        Me.Categories = cats

        Me.SelectedCategory = -1
        Me.SelectedWord = -1
    End Sub
    ''' <summary>
    ''' Loads the words of one category and prepends a synthetic "all words" row with WID -1,
    ''' carrying the category id. Both assignments to SelectedWord start a reload; the second leaves
    ''' -1 as the final selection.
    ''' </summary>
    Private Sub FillWords(ByVal CategoryId As Integer)
        Dim words As DataTable = DataDocuments.SelectWords(m_ds, CategoryId)

        Dim newRow As DataRow = words.NewRow
        newRow("CategoryID") = CategoryId
        newRow("WID") = -1
        newRow("Word") = "Alle Unterkategorien"
        words.Rows.InsertAt(newRow, 0)
        Me.Words = words
        Me.SelectedWord = 0

        Me.SelectedWord = -1
    End Sub

    ''' <summary>
    ''' Handle of the running load, or Nothing when idle. FillDocumentsTask and the completion
    ''' callback use it to merge repeated reload requests into one follow-up load.
    ''' </summary>
    Private m_TaskLoadDocuments As BLL.TaskHelper(Of DataTable)
    ''' <summary>
    ''' Builds a loader and a completion callback and starts the loader through TaskHelper. If a
    ''' load is already running, it only requests cancellation; the callback then notices the
    ''' cancellation and calls this method again, so any number of requests during one load result
    ''' in exactly one fresh load afterwards.
    ''' </summary>
    Public Sub FillDocumentsTask()

        ' Queries the documents for the current state, adds display columns and fills them row by
        ' row, checking the cancellation token between the expensive steps. It returns whatever
        ' table it has built, even after an error or cancellation.
        Dim loadDocuments = Function(token As System.Threading.CancellationToken)
                       Dim documents As DataTable = Nothing

                       Try
                           token.ThrowIfCancellationRequested()


                           If m_CurrentHID = String.Empty Then
                               documents = Nothing
                           Else
                               ' HID mode. Regular documents, unless only order documents are
                               ' requested, are merged with the ATV documents of the same HID;
                               ' including sub-elements appends "%" to the HID passed to
                               ' SelectATVDocuments.
                               If Me.Sub_Key_Type = String.Empty Then
                                   If Not Me.ShowAuftragDocumentsOnly Then
                                       If Me.FilterDates Then
                                           documents = DataDocuments.SelectDocuments(m_ds, m_CurrentHID, Me.SelectedCategory, Me.SelectedWord, m_AppSpace.DocumentRootFolder, Me.ExpiredDocumentsDate, String.Empty, String.Empty, m_QueryDocumentsFromSubElements, m_FilterDateFrom, m_FilterDateTo)
                                       Else
                                           documents = DataDocuments.SelectDocuments(m_ds, m_CurrentHID, Me.SelectedCategory, Me.SelectedWord, m_AppSpace.DocumentRootFolder, Me.ExpiredDocumentsDate, String.Empty, String.Empty, m_QueryDocumentsFromSubElements)
                                       End If
                                   End If
                                   token.ThrowIfCancellationRequested()

                                   Dim ATVDocuments As DataTable
                                   If Me.FilterDates Then
                                       ATVDocuments = DataDocuments.SelectATVDocuments(m_ds, If(m_QueryDocumentsFromSubElements, m_CurrentHID & "%", m_CurrentHID), m_AppSpace.DocumentRootFolder, m_FilterDateFrom, m_FilterDateTo)
                                   Else
                                       ATVDocuments = DataDocuments.SelectATVDocuments(m_ds, If(m_QueryDocumentsFromSubElements, m_CurrentHID & "%", m_CurrentHID), m_AppSpace.DocumentRootFolder, Nothing, Nothing)
                                   End If

                                   token.ThrowIfCancellationRequested()

                                   ' If ATV rows exist they are merged into the regular table or
                                   ' become the result. An empty ATV table is kept only when there
                                   ' is no regular table, so the list shows zero rows instead of
                                   ' Nothing.
                                   If Not ATVDocuments Is Nothing AndAlso
                                           ATVDocuments.Rows.Count > 0 Then
                                       If Not documents Is Nothing Then
                                           documents.Merge(ATVDocuments)
                                       Else
                                           documents = ATVDocuments
                                       End If
                                   ElseIf documents Is Nothing Then
                                       documents = ATVDocuments
                                   End If
                               Else
                                   ' Sub-key mode builds a quoted, comma-separated value list with
                                   ' single quotes doubled. For example, value "A'1" plus
                                   ' additional value "B" gives 'A''1','B'. A list of at most two
                                   ' characters, such as '' from a single empty value, runs no
                                   ' query and leaves documents as Nothing.
                                   Dim sacSubMergeValues As String = If(Me.Sub_Key_Value <> String.Empty, "'" & Me.Sub_Key_Value.Replace("'", "''") & "',", "")
                                   If Not Sub_Key_Additional_Values Is Nothing AndAlso Sub_Key_Additional_Values.Count > 0 Then
                                       sacSubMergeValues &= "'" & Join(Sub_Key_Additional_Values.Select(Function(v) If(v, String.Empty).Replace("'", "''")).ToArray, "','") & "'"
                                   End If
                                   sacSubMergeValues = sacSubMergeValues.TrimEnd(","c)
                                   If sacSubMergeValues.Length > 2 Then
                                       If Me.FilterDates Then
                                           ' In sub-key mode, sub-elements are never included when
                                           ' the date filter is active, because False is passed
                                           ' explicitly.
                                           documents = DataDocuments.SelectDocuments(m_ds, m_CurrentHID, Me.SelectedCategory, Me.SelectedWord, m_AppSpace.DocumentRootFolder, Me.ExpiredDocumentsDate, Me.Sub_Key_Type, sacSubMergeValues, False, m_FilterDateFrom, m_FilterDateTo)
                                       Else
                                           documents = DataDocuments.SelectDocuments(m_ds, m_CurrentHID, Me.SelectedCategory, Me.SelectedWord, m_AppSpace.DocumentRootFolder, Me.ExpiredDocumentsDate, Me.Sub_Key_Type, sacSubMergeValues)
                                       End If
                                   End If
                               End If

                               token.ThrowIfCancellationRequested()

                               If Not documents Is Nothing Then
                                   ' These display columns are added to the freshly queried table
                                   ' on every load, so they never already exist; only
                                   ' Zuweisungstext may come from the query and is added only when
                                   ' missing.
                                   documents.Columns.Add("thumbnail", GetType(Windows.Media.Imaging.BitmapSource))
                                   documents.Columns.Add("ZuweisungsartImage", GetType(Object))
                                   documents.Columns.Add("CategoryWord", GetType(String))
                                   documents.Columns.Add("Datum_Vertrag_SORT", GetType(String))
                                   documents.Columns.Add("Datum_Beginn_SORT", GetType(String))
                                   documents.Columns.Add("Datum_Ende_SORT", GetType(String))
                                   documents.Columns.Add("Datum_Erinnerung_SORT", GetType(String))

                                   Dim dateColumns As New List(Of String)
                                   dateColumns.Add("Datum_Vertrag")
                                   dateColumns.Add("Datum_Beginn")
                                   dateColumns.Add("Datum_Ende")
                                   dateColumns.Add("Datum_Erinnerung")

                                   If Not documents.Columns.Contains("Zuweisungstext") Then
                                       documents.Columns.Add("Zuweisungstext", GetType(String))
                                   End If


                                   For Each dr As DataRow In documents.Rows
                                       token.ThrowIfCancellationRequested()

                                       ' Each date column that holds a parsable value gets a
                                       ' string copy in its _SORT column from ToX14DateNulled;
                                       ' empty or unparsable dates leave the sort column DBNull.
                                       Dim d As Date = Date.MinValue
                                       For Each colName As String In dateColumns
                                           If Not IsDBNull(dr(colName)) AndAlso Date.TryParse(dr(colName), d) Then
                                               dr(colName & "_SORT") = BLL.FMCommon.ToX14DateNulled(d)
                                           End If
                                       Next
                                       ' Picks an icon by assignment kind. Element rows use the
                                       ' type image of the currently selected element, sub-element
                                       ' rows load their own element by HID (one lookup per row),
                                       ' and the fixed kinds use pack URIs into this assembly.
                                       Select Case dr("Zuweisungsart").ToString.ToLower
                                           Case "element"
                                               If Not Me.m_SelectedElement Is Nothing Then
                                                   If m_AppSpace.ObjectTypes.ContainsKey(m_SelectedElement.TypeId) Then
                                                       Dim sOt As ObjectType = m_AppSpace.ObjectTypes(m_SelectedElement.TypeId)
                                                       If Not sOt.Image Is Nothing Then
                                                           dr("ZuweisungsartImage") = sOt.Image.Image.Image
                                                       End If
                                                   End If
                                               End If

                                           Case "unterelement"
                                               Dim sSublelement As PIDXEntry = DataElements.SelectElement(m_ds, New HID(dr("HID")), String.Empty)
                                               If Not sSublelement Is Nothing AndAlso m_AppSpace.ObjectTypes.ContainsKey(sSublelement.TypeId) Then
                                                   Dim sOt As ObjectType = m_AppSpace.ObjectTypes(sSublelement.TypeId)
                                                   If Not sOt.Image Is Nothing Then
                                                       dr("ZuweisungsartImage") = sOt.Image.Image.Image
                                                   End If
                                               End If

                                           Case "wartung"
                                               dr("ZuweisungsartImage") = "/TORRANOR.Framework.Core;component/UI/Images/Gear.png"

                                           Case "auftrag"
                                               dr("ZuweisungsartImage") = "/TORRANOR.Framework.Core;component/UI/Images/Firma.png"

                                           Case "vererbt"
                                               dr("ZuweisungsartImage") = "/TORRANOR.Framework.Core;component/UI/Images/DocumentInherited.png"

                                       End Select
                                       ' Combined label for display, for example "A" and "B" give
                                       ' "A - B".
                                       dr("CategoryWord") = dr("Category") & " - " & dr("Word")

                                       ' Thumbnails are fetched only in block mode. The image is
                                       ' assigned through the dispatcher, so the row update
                                       ' happens on the thread that created the view model.
                                       If ViewMode = ViewModeBlock Then
                                           Dim doc As BLL.Documents.Document = BLL.Documents.DocumentHelper.LoadDocumentThumbnail(dr("ID"), m_ds)

                                           If Not doc.Thumbnail Is Nothing Then
                                               m_Dispatcher.Invoke(New Action(Of DataRow, Byte())(AddressOf SetSync), dr, doc.Thumbnail)
                                           End If
                                       End If
                                   Next
                               End If
                           End If

                           token.ThrowIfCancellationRequested()
                       Catch ex As OperationCanceledException
                           LogHandler.LogError(GetType(DocumentViewerViewModel), "Task has been canceled in query AsyncFillDocuments.", ex)
                       Catch ex As Exception
                           LogHandler.LogError(GetType(DocumentViewerViewModel), "Error in query AsyncFillDocuments.", ex)
                           LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim Laden der Dokumente.", ex)
                       End Try

                       Return documents
                   End Function


        ' Runs when the loader finishes. If no cancellation was requested, it publishes the table
        ' and the header count; otherwise it clears the handle and starts the follow-up load. The
        ' handle is cleared first so that FillDocumentsTask starts a new load instead of
        ' cancelling again.
        Dim onDocumentsLoaded = Function(task As Task(Of DataTable))
                       Try
                           Dim requestCanceled As Boolean = m_TaskLoadDocuments.TokenSource.IsCancellationRequested
                           m_TaskLoadDocuments = Nothing
                           If requestCanceled = False Then
                               Documents = task.Result
                               ' The header shows the row count after the template text, or after
                               ' "Dokumente" when no template is set. For example, a template
                               ' "Akten" and 12 rows give "Akten (12)", and no table gives "(0)".
                               TabHeaderText = If(TabHeaderTemplateText = String.Empty, "Dokumente", TabHeaderTemplateText) & " (" & If(Documents Is Nothing, 0, Documents.Rows.Count) & ")"
                           Else
                               ' Chain next document refresh
                               FillDocumentsTask()
                           End If
                           IsDocumentsLoading = m_TaskLoadDocuments IsNot Nothing
                       Catch ex As Exception
                           LogHandler.ShowError(GetType(DocumentViewerViewModel), "Fehler beim Laden der Dokumente.", ex)
                       End Try
                       Return Nothing
                   End Function

        ' While data updates are suspended, reload requests are dropped entirely, not queued.
        If Not Me.SuspendDataUpdates Then
            If m_TaskLoadDocuments IsNot Nothing Then
                m_TaskLoadDocuments.Cancel(True)
            Else
                IsDocumentsLoading = True
                m_TaskLoadDocuments = BLL.TaskHelper(Of DataTable).Create(loadDocuments, onDocumentsLoaded)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Public entry point used by all setters and commands; it always goes through the
    ''' cancel-and-restart logic of FillDocumentsTask.
    ''' </summary>
    Public Sub FillDocuments()
        FillDocumentsTask()
    End Sub

    ''' <summary>
    ''' Builds the list of category/word pairs offered for new documents. With an empty DOC_WORDS
    ''' setting every pair is offered; otherwise only pairs whose "CategoryId,WordId" appears in the
    ''' setting. For example, "1,2;1,3" keeps category 1 with words 2 and 3.
    ''' </summary>
    Public Sub FillDefaultDocumentWords()
        Try
            'Daten holen
            Dim dataTable As DataTable = DataDocuments.SelectCategoriesAndWords(m_ds)

            'Filter
            Dim setFilterWords As New HashSet(Of String)
            Dim filter As String = FilterWords

            If filter <> String.Empty Then
                ' Duplicate filter entries are collapsed by the HashSet, so they do not affect the
                ' result.
                Dim splFilter() As String = filter.Split(";"c)
                For Each sfilter As String In splFilter
                    If Not setFilterWords.Contains(sfilter) Then
                        setFilterWords.Add(sfilter)
                    End If
                Next
            End If

            Dim dws = From row In dataTable.Rows Select docword = New DocumentWord With
                            {.Category = row("Category"), .CategoryId = row("CategoryId"), .Word = row("Word"), .WordId = row("WID")} Where setFilterWords.Count = 0 OrElse setFilterWords.Contains(docword.CategoryId & "," & docword.WordId)

            DefaultDocumentWords = dws.ToList

            OnPropertyChanged("DefaultDocumentWords")
        Catch ex As Exception
            ' Errors are only logged, so the previous DefaultDocumentWords list stays in place.
            LogHandler.LogError(GetType(DocumentViewerViewModel), "Error filling DefaultDocumentWords.", ex)
        End Try
    End Sub

#End Region

#Region "Documents"
    ''' <summary>
    ''' Walks the loaded rows that still have no thumbnail and checks each path; it changes no data,
    ''' and errors on single rows are swallowed so the loop continues.
    ''' </summary>
    Private Sub CreateThumbnailImages()
        Try
            If Not Me.Documents Is Nothing Then
                For Each dr As DataRow In Me.Documents.Rows
                    Try
                        If IsDBNull(dr("thumbnail")) Then
                            IO.File.Exists(dr("PATH").ToString)
                        End If
                    Catch ex As Exception

                    End Try

                Next
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(DocumentViewerViewModel), "Fehler beim laden der Dateivorschau.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Target of the dispatcher call in the loader; converts the thumbnail bytes to an image and
    ''' stores it in the row's thumbnail column.
    ''' </summary>
    Private Sub SetSync(dr As DataRow, thumbBuffer As Byte())
        dr("thumbnail") = DataImages.ImageFromBuffer(thumbBuffer)
    End Sub
#End Region

#Region "Dataview Commands"
    ''' <summary>
    ''' Applies the current user's stored column layout for this application space to the grid,
    ''' under the key "DocumentViewer".
    ''' </summary>
    Public Sub LoadView(ByVal dg As ISH.Wpf.Controls.DataGrid)
        BLL.FMWPFLayer.ApplyListenansicht(m_ds, m_AppSpace.Name, "DocumentViewer", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID, dg)
    End Sub
    ''' <summary>
    ''' Stores width and display index of every column whose header is a string, keyed by that
    ''' header text. Columns with other header types are neither saved nor matched when loading.
    ''' </summary>
    Public Sub SaveView(ByVal dg As ISH.Wpf.Controls.DataGrid)
        For Each column As ISH.Wpf.Controls.DataGridColumn In dg.Columns
            If Not column.Header Is Nothing AndAlso TypeOf column.Header Is String Then
                BLL.FMWPFLayer.SaveListenansicht(m_ds, m_AppSpace.Name, "DocumentViewer", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID, column.Header, "Width", column.ActualWidth)
                BLL.FMWPFLayer.SaveListenansicht(m_ds, m_AppSpace.Name, "DocumentViewer", PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID, column.Header, "Index", column.DisplayIndex)
            End If
        Next
    End Sub
#End Region

End Class
