' A WPF user control hosts a DataVisualizer grid and keeps it in step with a view model and the
' application's object tree. Setting ViewModel binds it as DataContext and subscribes to its
' changes, so each Elements change rebinds the grid and resets its selection and two category tree
' checks. Selecting a grid row, while the sync checkbox is ticked, resolves that row to a PIDX
' entry and runs the application command that selects it in the object tree. Loading runs only
' once the control raises Loaded.
Imports ISH
Imports ISH.Wpf.Common
Imports TORRANOR.Framework.Core
Imports TORRANOR.Module.Common.ISHHelper
Imports ISH.Dialogs
Imports System.ComponentModel
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Forms.Integration
Imports System.Windows.Interactivity
Imports ISH.XMLStructure.XMLStructure

Public Class ucSchilderListe
  Inherits UserControl
  Private m_ds As ISHDataSource
  Private m_dv As DataVisualizer
  Private m_ViewModel As ucSchilderListeViewModel
  Private m_Container As IUnityContainer
  Private m_AppSpace As ApplicationSpace
  ''' <summary>
  ''' Cleared while the grid is rebound, so selection events raised by rebinding or ClearSelection
  ''' do not push a selection to the object tree.
  ''' </summary>
  Private m_AllowSync As Boolean = True
  ''' <summary>
  ''' Row index last sent to the object tree; -1 means none. Further selection changes within the
  ''' same row are ignored.
  ''' </summary>
  Private m_OldRowIndex As Integer = -1
  ''' <summary>
  ''' Fetched from the application space on first use and then reused.
  ''' </summary>
  Private m_SelectInTreeCommand As UICommand

  Sub New(container As IUnityContainer, appSpace As ApplicationSpace, ByVal ds As ISHDataSource, eventaggregator As IEventAggregator)
    ' This call is required by the designer.
    InitializeComponent()
    m_ds = ds
    m_Container = container
    m_AppSpace = appSpace
    m_dv = New DataVisualizer()
    m_dv.ShowEmptyColumns = True
    m_dv.NewColumnVisibility = True
    hostDVVisualizer.Child = m_dv
    AddHandler m_dv.MainGrid.SelectionChanged, AddressOf MainGrid_SelectionChanged
  End Sub

  Public Property ViewModel As ucSchilderListeViewModel
    Get
      Return m_ViewModel
    End Get
    Set(value As ucSchilderListeViewModel)
      m_ViewModel = value
      DataContext = value
      AddHandler m_ViewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
    End Set
  End Property

  Private Sub OnViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    m_AllowSync = False
    ' Only an Elements change rebinds; ToUpper makes the name comparison case-insensitive.
    If e.PropertyName.ToUpper = "ELEMENTS" Then
      If m_ViewModel.Elements IsNot Nothing Then
        m_dv.DataSource = m_ViewModel.Elements.Table
      Else
        m_dv.DataSource = Nothing
      End If
      ' Reset so that the first row selected in the new data is always sent, even if it has the
      ' old index.
      m_OldRowIndex = -1
      '*** Reset NodeCheckOptions
      m_dv.MainGrid.ClearSelection()
      ' Find searches the whole tree; only the first match is unchecked, and a missing node is
      ' skipped.
      Dim TreeNodes() As System.Windows.Forms.TreeNode = m_dv.CategoryTree.Nodes.Find("ORIG_HID", True)
      If TreeNodes.Length > 0 Then
        TreeNodes(0).Checked = False
      End If
      TreeNodes = m_dv.CategoryTree.Nodes.Find("VIEWNAME", True)
      If TreeNodes.Length > 0 Then
        TreeNodes(0).Checked = False
      End If
    End If
    m_AllowSync = True
  End Sub

  Private Sub MainGrid_SelectionChanged(sender As Object, e As EventArgs)
    Dim syncoption As Boolean? = chkSync.IsChecked
    ' A null checkbox state passes this test, but the inner test requires a value, so only a
    ' checked box (True) leads to a tree selection.
    If Not syncoption.HasValue OrElse syncoption.Value Then
      If m_AllowSync AndAlso syncoption.HasValue AndAlso m_dv.MainGrid.SelectedCells.Count > 0 AndAlso (m_OldRowIndex <> m_dv.MainGrid.SelectedCells(0).RowIndex AndAlso m_dv.MainGrid.SelectedCells(0).OwningRow.DataBoundItem IsNot Nothing AndAlso TypeOf (m_dv.MainGrid.SelectedCells(0).OwningRow.DataBoundItem) Is DataRowView) Then
        '*** Selektiertes Element lesen
        Dim views As DataRowView = CType(m_dv.MainGrid.SelectedCells(0).OwningRow.DataBoundItem, DataRowView)
        Dim pidx As PIDXEntry
        ' VIEWNAME is optional in the bound table; without it an empty view name is passed.
        If views.Row.Table.Columns.Contains("VIEWNAME") Then
          pidx = DataElements.SelectElement(m_ds, New HID(views("HID")), views("VIEWNAME"))
        Else
          pidx = DataElements.SelectElement(m_ds, New HID(views("HID")), "")
        End If
        '*** Parameter generieren ...
        Dim CommandParam As New SingleEntryCommandParameter(pidx.HID.ToString, pidx.GUID, pidx)
        '*** als ObjectLink wieder zurück in die Organizer-Komponente (aufwendig, aber es gibt keinen anderen Weg)
        If m_SelectInTreeCommand Is Nothing Then m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
        m_SelectInTreeCommand.Execute(CommandParam)
        ' Recorded only after the command has run, so a row whose lookup or command throws can be
        ' sent again.
        m_OldRowIndex = m_dv.MainGrid.SelectedCells(0).RowIndex
      End If
    End If
  End Sub

  Private Sub ucSchilderListe_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' Any exception from loading is logged and shown rather than escaping the Loaded event.
    Try
      '*** Ladevorgang kann erst nach dem Laden der Selektion ausgeführt werden um Unterbrechungen zu vermeiden, 
      ' daher muss die GUI bereits gerendert sein ... Daher erst nach dem Laden im Event "Loaded"
      If (m_ViewModel IsNot Nothing) Then
        m_ViewModel.LoadAll()
      End If
    Catch ex As Exception
      LogHandler.ShowError(GetType(ucSchilderListe), "Fehler beim Laden der Schilder.", ex)
    End Try
  End Sub
End Class


''' <summary>
''' A second user control whose constructor only builds its XAML content.
''' </summary>
Public Class ucSchilder
  Inherits UserControl

  Public Sub New()
    InitializeComponent()
  End Sub

  Private Sub ucSchilder_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    If (Me.DataContext IsNot Nothing) Then
      Dim m_ViewModel As SchilderViewModel = TryCast(Me.DataContext, SchilderViewModel)
    End If
  End Sub

End Class
