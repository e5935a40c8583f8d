' Code-behind for a tree-grid list of maintenance items. It gets a data source and the current
' user id either from the constructor or, on Loaded, from the region manager's Unity container. It
' then applies the saved column layout, and saves column widths and order when the save command is
' clicked. Selection changes wait 100 ms on a DispatcherTimer before the selected items go to the
' view model held in DataContext. ShowAsDailyMaintainList cuts the control down to a reduced list
' with two insert commands.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports ISH.Wpf.Controls
Imports TORRANOR.Framework.Core
Imports System.Windows.Threading

''' <summary>
''' Interaction logic for MTTree.xaml
''' </summary>
Public Class MTTree

	Dim m_ds As ISHDataSource
	Dim m_UserId As Integer
	''' <summary>
	''' Created on the first selection change and reused after that.
	''' </summary>
	Private m_SelectionChangedTimer As DispatcherTimer

	Public Sub New(ds As ISHDataSource)
		InitializeComponent()
		m_ds = ds
		m_UserId = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
	End Sub

	Private Sub cmdSaveView_Click(sender As Object, e As RoutedEventArgs)
		If Not (m_ds Is Nothing) Then
			Dim treeView As TreeGrid.TreeGridView = DirectCast(Me.lstMaintains.View, TreeGrid.TreeGridView)
			For Each col As GridViewColumn In treeView.Columns
				' The column header is the storage key, so columns without a header are not saved.
				If col.Header <> String.Empty Then
					' The position in Columns is the current on-screen order, so a column the user
					' dragged is saved at its new place.
					Dim newIndex As Integer = treeView.Columns.IndexOf(col)
					' The key gets "_" plus the control's Name when it has one, so each named
					' instance keeps its own layout. LoadView builds the same key, so both must
					' change together.
					ISH.BLL.FMWPFLayer.SaveListenansicht(m_ds, "MTList" & If(Me.Name = String.Empty, "", "_" & Me.Name), "Listenansicht", m_UserId, col.Header, "Width", col.ActualWidth)
					ISH.BLL.FMWPFLayer.SaveListenansicht(m_ds, "MTList" & If(Me.Name = String.Empty, "", "_" & Me.Name), "Listenansicht", m_UserId, col.Header, "Index", newIndex)
				End If
			Next
		End If
	End Sub

	Private Sub LoadView(uid As Integer)
		Dim tv As TreeGrid.TreeGridView = DirectCast(Me.lstMaintains.View, TreeGrid.TreeGridView)
		ISH.BLL.FMWPFLayer.ApplyListenansicht(m_ds, "MTList" & If(Me.Name = String.Empty, "", "_" & Me.Name), "Listenansicht", uid, tv)
	End Sub

	Private Sub TreeView_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
		If m_SelectionChangedTimer Is Nothing Then
			m_SelectionChangedTimer = New DispatcherTimer()
			m_SelectionChangedTimer.Interval = New TimeSpan(0, 0, 0, 0, 100)
			AddHandler m_SelectionChangedTimer.Tick, AddressOf OnSelectionChangedTimer
		End If

		' on selection changed, restart the timer, so that we do not process the same item several times
		m_SelectionChangedTimer.Tag = sender
		' Turning the timer off and on restarts the interval, so a burst of changes within 100 ms
		' gives one tick for the last sender.
		m_SelectionChangedTimer.IsEnabled = False
		m_SelectionChangedTimer.IsEnabled = True
	End Sub

	Private Sub OnSelectionChangedTimer(sender As Object, e As EventArgs)
		' stop the timer because we already reacted on that tick
		m_SelectionChangedTimer.IsEnabled = False
		' Tag holds the sender of the latest selection change.
		Dim tv As TreeGrid.TreeView = DirectCast(m_SelectionChangedTimer.Tag, TreeGrid.TreeView)
		If tv.SelectedItems.Count > 0 Then
			VM.SelectedMaintains = tv.SelectedItems
		Else
			' An empty selection sets the view model to Nothing instead of an empty collection.
			VM.SelectedMaintains = Nothing
		End If
	End Sub

	Private ReadOnly Property VM As MTTreeViewModel
		Get
			Return DirectCast(Me.DataContext, MTTreeViewModel)
		End Get
	End Property

	Private Sub MTTree_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		' Without a data source from the constructor, one is resolved here; with no region
		' manager, no layout is applied.
		If m_ds Is Nothing Then
			Dim rm As TORRANORRegionManager = DirectCast(RegionManager.GetRegionManager(Me), TORRANORRegionManager)
			If Not rm Is Nothing Then
				m_ds = rm.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()
				m_UserId = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
			End If
		End If

		If Not m_ds Is Nothing Then
			LoadView(m_UserId)
		End If
	End Sub

	Friend Sub ShowAsDailyMaintainList()
		' Rows 0 and 1 are collapsed to zero height.
		Me.grdMain.RowDefinitions(0).MinHeight = 0
		Me.grdMain.RowDefinitions(0).Height = New GridLength(0)
		Me.grdMain.RowDefinitions(1).MinHeight = 0
		Me.grdMain.RowDefinitions(1).Height = New GridLength(0)
		splitbtnIntervallTypesFilter.IsEnabled = False

		spanCommitDialyMaintains.Visibility = Visibility.Visible

		Dim strAllowedColumns As String = "colHID,colName,colMTName,colMTDesc,colGewerk,colNummber,colITYPE_Name,colLastMT"
		' Walks backwards so that RemoveAt does not shift the columns still to be checked.
		For i As Integer = DirectCast(Me.lstMaintains.View, GridView).Columns.Count - 1 To 0 Step -1
			Dim ColName As String = CType(DirectCast(Me.lstMaintains.View, GridView).Columns(i), ISH.Wpf.Controls.TreeGrid.ExtendedGridViewColumn).Name
			If ColName Is Nothing Then ColName = ""
			' The check is a substring test on the comma-separated list, and columns with no Name
			' are always removed.
			If (ColName = String.Empty OrElse strAllowedColumns.Contains(ColName) = False) Then
				DirectCast(Me.lstMaintains.View, GridView).Columns.RemoveAt(i)
			End If
		Next

		' Clears the menu and panel, then re-adds only the two insert commands.
		cmnuTree.Items.Clear()
		spanMaintainFunctions.Children.Clear()

		cmnuTree.Items.Add(mnuMTA_InsertMT)
		cmnuTree.Items.Add(mnuMTA_InsertMTWithComment)

		spanMaintainFunctions.Children.Add(cmdInsertMT)
		spanMaintainFunctions.Children.Add(cmdInsertMTWithComment)

		cmdInsertMT.Visibility = Visibility.Visible
		mnuMTA_InsertMT.Visibility = Visibility.Visible
		cmdInsertMTWithComment.Visibility = Visibility.Visible
		mnuMTA_InsertMTWithComment.Visibility = Visibility.Visible
	End Sub

End Class
