' Hosts a main view model resolved from the Unity container and links it to this control's own tab
' view model. The constructor hands the data source to GarlaRen.ATVMain first. The first Loaded
' event resolves both view models, gives the main one a fresh AssignID, sets the data contexts and
' hooks the tab header update. A Bereich set before loading is held in m_Bereich and applied
' during Loaded. Requests from the main view model for document path, Anlage and Standort are
' answered from the tab view model through ByRef parameters.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.UIParts
Imports Microsoft.Practices.Unity

''' <summary>
''' Interaction logic for ATListTab.xaml
''' </summary>
Partial Public Class ATListTab
    Inherits UserControl




#Region "Declarations"
    ''' <summary>
    ''' Registered with a default of Nothing; the instance property UseAppSpaceRootPath keeps its
    ''' own field, and the document path handler reads that field, not this attached value.
    ''' </summary>
    Public Shared ReadOnly UseAppSpaceRootPathProperty As DependencyProperty = DependencyProperty.RegisterAttached("UseAppSpaceRootPath", GetType(Boolean), GetType(ATListTab), New PropertyMetadata(Nothing))
    Private _UseAppSpaceRootPath As Boolean
    Private m_Container As Unity.IUnityContainer
    Private m_TabItem As TabItem
    Private m_ViewModel As ATListTabViewModel
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to the view model's events; it is assigned
    ''' once, in Loaded.
    ''' </summary>
    Private WithEvents m_AuftragMainVM As GarlaRen.MainViewModel
    ''' <summary>
    ''' Loaded can fire again when the control re-enters the visual tree, so setup runs only once.
    ''' </summary>
    Private m_IsLoaded As Boolean
    ''' <summary>
    ''' Pending Bereich value; SetBereich clears it once applied, so a later set with the same text
    ''' is processed again.
    ''' </summary>
    Private m_Bereich As String = String.Empty
#End Region

#Region "Properties"


    Public Property UseAppSpaceRootPath() As Boolean
        Get
            Return _UseAppSpaceRootPath
        End Get
        Set(value As Boolean)
            _UseAppSpaceRootPath = value
        End Set
    End Property
    Public Property Bereich As String
        Get
            ' Returns the ID of the selected row, not m_Bereich; the null-conditional chain gives
            ' Nothing when the view model, context or selection is missing.
            Return m_AuftragMainVM?.AuftraegeContext?.SelectedBereich?("ID").ToString
        End Get
        Set(value As String)
            If value <> m_Bereich Then
                m_Bereich = value
                If m_AuftragMainVM IsNot Nothing AndAlso m_AuftragMainVM.AuftraegeContext IsNot Nothing Then
                    ' A list that already contains the selected ID is not reapplied, so the
                    ' user's choice is kept. Example: selected ID 5 and value "3;5;" lists
                    ' ID 5, so nothing changes.
                    If m_AuftragMainVM.AuftraegeContext.SelectedBereich Is Nothing OrElse Not (";" & value).Contains(";" & m_AuftragMainVM?.AuftraegeContext?.SelectedBereich?("ID").ToString & ";") Then
                        SetBereich(value)
                    End If
                Else
                    ' Without a context yet, SetBereich only stores the value so that Loaded can
                    ' apply it.
                    SetBereich(value)
                End If
            End If
        End Set
    End Property
    Public Shared Function GetUseAppSpaceRootPath(element As DependencyObject) As Boolean
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CBool(element.GetValue(UseAppSpaceRootPathProperty))
    End Function
    Public Shared Sub SetUseAppSpaceRootPath(element As DependencyObject, value As Boolean)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(UseAppSpaceRootPathProperty, value)
    End Sub
    Public ReadOnly Property AuftragMainVM As GarlaRen.MainViewModel
        Get
            Return m_AuftragMainVM
        End Get
    End Property

#End Region

    Public Sub New(ByVal container As Unity.IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        m_Container = container
        ' A failure here is reported through ShowError, and construction still completes.
        Try
            GarlaRen.ATVMain.DataSource = ds
            Call GarlaRen.ATVMain.InitializeSecPolicy()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ATListTab), "Fehler beim laden der Auftragsverwaltungsintegration.", ex)
        End Try

    End Sub

    Private Sub ATListTab_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Clearing the DataContext switches the main view model back to its AuftragMain view.
        If e.NewValue Is Nothing AndAlso m_AuftragMainVM IsNot Nothing Then
            m_AuftragMainVM.CurrentView = m_AuftragMainVM.AuftragMain
        End If
    End Sub

    Private Sub ATListTab_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_IsLoaded Then
            m_IsLoaded = True
            Try
                Dim regionManager = Microsoft.Practices.Prism.Regions.RegionManager.GetRegionManager(Me)
                If regionManager IsNot Nothing Then
                    ' In a template region the content is only disabled and nothing is resolved; a
                    ' region manager of another type fails the cast and ends up in the log.
                    If Not CType(regionManager, TORRANORRegionManager).IsTemplateRegion Then
                        If m_ViewModel Is Nothing Then
                            m_ViewModel = m_Container.Resolve(Of ATListTabViewModel)()
                        End If
                        Me.LayoutRoot.DataContext = m_ViewModel


                        If m_AuftragMainVM Is Nothing Then
                            m_AuftragMainVM = m_Container.Resolve(Of GarlaRen.MainViewModel)()
                            ' Each control instance gets its own GUID as AssignID, of type "HID".
                            m_AuftragMainVM.AuftraegeContext.AssignIDType = "HID"
                            m_AuftragMainVM.AuftraegeContext.AssignID = Guid.NewGuid.ToString
                        End If
                        ' A Bereich set before loading can only be applied now that the main view
                        ' model exists.
                        If Not m_Bereich = String.Empty Then
                            SetBereich(m_Bereich)
                        End If
                        m_AuftragMainVM.ChangeViewVisibility = Visibility.Visible
                        m_AuftragMainVM.ShowButtonText = False

                        m_ViewModel.AuftragVM = m_AuftragMainVM.AuftraegeContext
                        m_ViewModel.AuftragMainVM = m_AuftragMainVM
                        m_ViewModel.CheckCommandHistoryPublic()

                        ' Hooked after AuftragVM and AuftragMainVM are set, so the header is bound
                        ' only once the view model is complete.
                        AddHandler m_ViewModel.TabItemHeaderBindingValueChanged, AddressOf SetTabItemHeaderBinding
                        Me.ATMain.DataContext = m_AuftragMainVM
                    Else
                        Me.ATMain.IsEnabled = False
                    End If
                End If
            Catch ex As Exception
                ' Errors during setup are logged only, leaving the tab partly wired.
                ISH.LogHandler.LogError(GetType(ATListTab), ex.ToString, ex)
            End Try
        End If
    End Sub

    Private Sub SetTabItemHeaderBinding(sender As Object, e As EventArgs)
        ' Only a direct TabItem parent gets its header bound to the view model's Header property.
        If Me.Parent IsNot Nothing AndAlso TypeOf Me.Parent Is TabItem Then
            m_TabItem = CType(Me.Parent, TabItem)
            m_TabItem.DataContext = Me.m_ViewModel
            m_TabItem.SetBinding(TabItem.HeaderProperty, "Header")
        End If
    End Sub

    Private Sub m_AuftragMainVM_GetATVDocPath(ByRef DocPath As String) Handles m_AuftragMainVM.GetATVDocPath
        ' The ByRef DocPath keeps the caller's value when the flag is off or the view model
        ' returns an empty path; the two handlers below follow the same rule.
        If UseAppSpaceRootPath Then
            Dim DefaultPath As String = m_ViewModel.GetDocPath
            If DefaultPath <> String.Empty Then
                DocPath = DefaultPath
            End If
        End If
    End Sub

    Private Sub m_AuftragMainVM_GetAnlage(ByRef Anlage As String) Handles m_AuftragMainVM.GetAnlage
        Dim DefaultAnlage As String = m_ViewModel.GetAnlage
        If DefaultAnlage <> String.Empty Then
            Anlage = DefaultAnlage
        End If
    End Sub
    Private Sub m_AuftragMainVM_GetStandort(ByRef Standort As String) Handles m_AuftragMainVM.GetStandort
        Dim DefaultStandort As String = m_ViewModel.GetStandort
        If DefaultStandort <> String.Empty Then
            Standort = DefaultStandort
        End If
    End Sub
    ''' <summary>
    ''' For a list such as "3;5" the filter becomes "ID &lt;=0 OR ID = 3 OR ID = 5 " after the
    ''' trailing "OR " is cut off, selection is enabled, and the first filtered row matching any
    ''' listed ID is selected. A single ID leaves the filter empty, so all rows are shown, and
    ''' disables selection. An empty string changes nothing.
    ''' </summary>
    Private Sub SetBereich(ByVal bereich As String)
        If bereich <> String.Empty Then
            If Me.m_AuftragMainVM IsNot Nothing AndAlso m_AuftragMainVM.AuftraegeContext.Bereiche IsNot Nothing Then
                Dim filter As String = ""
                If bereich.Contains(";") Then
                    filter = "ID <=0 OR "
                    For Each x As String In bereich.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                        filter &= "ID = " & x & " OR "
                    Next
                    filter = filter.Substring(0, filter.Length - 3)
                    m_AuftragMainVM.AuftraegeContext.BereichEnable = True
                Else
                    m_AuftragMainVM.AuftraegeContext.BereichEnable = False
                End If
                m_AuftragMainVM.AuftraegeContext.Bereiche.RowFilter = filter
                Dim bereichFound As Boolean = False
                ' Rows are visited in the filtered view's order, so with a list the earliest
                ' matching row wins, not the first ID listed.
                For Each row In m_AuftragMainVM.AuftraegeContext.Bereiche
                    If bereich.Contains(";") Then
                        For Each x As String In bereich.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                            If row("ID") = x Then
                                m_AuftragMainVM.AuftraegeContext.SelectedBereich = row
                                bereichFound = True
                                Exit For
                            End If
                        Next
                    Else
                        If row("ID") = bereich Then
                            m_AuftragMainVM.AuftraegeContext.SelectedBereich = row
                            Exit For
                        End If
                    End If
                    If bereichFound Then
                        Exit For
                    End If
                Next
                ' Cleared only when the Bereiche view exists; otherwise the value waits in
                ' m_Bereich for Loaded.
                m_Bereich = String.Empty
            Else
                m_Bereich = bereich
            End If

        End If
    End Sub
End Class
