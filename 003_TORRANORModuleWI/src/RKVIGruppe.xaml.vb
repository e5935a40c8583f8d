' Hosts a group view whose item grid gets its columns from the view model instead of from markup.
' Setting VM points the main panel and both grids at the model and calls DataChanged, which the
' control's DataContextChanged event also calls. The first call that finds a model copies the
' model's Columns into dgItems, subscribes to later column changes, and sets a flag so that later
' calls do nothing. Cell selection from both grids and two filter events are passed on to the
' model.
Imports ISH.BLL
Imports ISH.Common
Imports ISH.PlugInLib
Imports ISH.RKVView.BLL
Imports ISH.Wpf.Controls
Imports ISH.XMLStructure
Imports System.Collections.Specialized
Imports System.Windows


Public Class RKVIGruppe
  Inherits System.Windows.Controls.UserControl
  Private m_ds As ISHDataSource
  Private m_UserId As Integer
  ''' <summary>
  ''' Das Datagrid mit eigenen Columns füllen.
  ''' Das Datagrid muss leer sein!!
  ''' </summary>
  ''' <remarks></remarks>
  Private m_DataContextChanged As Boolean = False
  Private m_ViewModel As RKVIGruppeViewModel
  Public Property VM() As RKVIGruppeViewModel
    Get
      Return m_ViewModel
    End Get
    Set(ByVal value As RKVIGruppeViewModel)
      m_ViewModel = value
      ' The main panel and both grids share the model as DataContext; columns are wired only for
      ' the first non-null model, so a later model changes only these contexts.
      Me.gMain.DataContext = m_ViewModel
      Me.dgItems.DataContext = m_ViewModel
      Me.dgVersions.DataContext = m_ViewModel
      DataChanged()

    End Set
  End Property

  Public Property Selectors() As ucMultiObjektLiegenschaftSelector

  Public Sub New(ds As ISHDataSource)

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    m_ds = ds
    ' The user ID is read once here and is not refreshed later.
    m_UserId = PlugInManager.Instance.SecurityProvider.CurrentUser.ID

  End Sub
#Region "Routed Events Handlers"
  Private Sub RKVIMain_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

  End Sub
#End Region


#Region "..Methods.."

  ''' <summary>
  ''' m_ViewModel is set only through VM, so this does nothing until VM has been assigned.
  ''' </summary>
  Private Sub RKVIGruppe_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    DataChanged()
  End Sub
  Private Sub DataChanged()
    ' The flag makes the column copy and handler subscription run once; a second run would add the
    ' same columns to dgItems twice.
    If m_ViewModel IsNot Nothing AndAlso Not m_DataContextChanged Then
      ' A model with three columns adds indexes 0, 1 and 2 in that order, after any columns
      ' dgItems already has.
      For i As Integer = 0 To m_ViewModel.Columns.Count - 1
        dgItems.Columns.Add(m_ViewModel.Columns(i))
      Next
      ' Only the first entry of NewItems or OldItems is applied, and an added column is appended
      ' rather than inserted at its index; Move and Replace are ignored.
      AddHandler m_ViewModel.Columns.CollectionChanged, Sub(s As Object, e2 As NotifyCollectionChangedEventArgs)
                                                          Select Case e2.Action
                                                            Case NotifyCollectionChangedAction.Add
                                                              dgItems.Columns.Add(CType(e2.NewItems(0), DataGridColumn))
                                                            Case NotifyCollectionChangedAction.Remove
                                                              dgItems.Columns.Remove(CType(e2.OldItems(0), DataGridColumn))
                                                            Case NotifyCollectionChangedAction.Reset
                                                              dgItems.Columns.Clear()
                                                            Case Else

                                                          End Select
                                                        End Sub
      m_DataContextChanged = True

      ' Runs after the columns are wired, on the same one-time path.
      Me.Selectors = Me.LoadFilterLiegSelector
    End If

  End Sub

#End Region

  ''' <summary>
  ''' Both grids' selections are copied on every change, whichever grid raised it.
  ''' </summary>
  Private Sub dgItems_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs)
    If VM IsNot Nothing Then
      VM.SelectedItemsCells = dgItems.SelectedCells
      VM.SelectedChangesCells = dgVersions.SelectedCells
    End If
  End Sub

  Private Sub ChangeFilterSelectionChanged(sender As Object, e As RoutedEventArgs)
    If VM IsNot Nothing Then
      VM.ApplyChangedFilters()
      ' After the change filters are applied, the model's assigned Liegenschaften limit what the
      ' selector offers.
      Me.LoadFilterLiegSelector.IncludedRKVIDs = VM.AssignedLiegenschaften
    End If
  End Sub
  Private Sub FilterSelectionChanged(sender As Object, e As RoutedEventArgs)
    If VM IsNot Nothing Then
      VM.ApplyFilters()
    End If
  End Sub

End Class
