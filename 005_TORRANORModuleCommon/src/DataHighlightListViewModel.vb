' Holds the state of a highlight list dialog: the highlight infos of the current application space
' and the combined security groups for it. The infos are read through ElementHighlightDataProvider
' on each access, while the right groups are loaded once in the constructor. OK writes the infos
' to the data source and then raises the OK event, and Cancel only raises the cancel event. The
' visual tree helpers locate a DataGrid cell, scrolling it into view when it has not been
' generated.
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core

Public Class DataHighlightListViewModel
    Inherits DialogViewModel

    Private m_SelectedRightGroups As System.Collections.IList
    Public ReadOnly Property Infos() As ObservableCollection(Of DataHighlightInfo.DataHighlightInfo)
        Get
            ' No copy is kept; each read asks the provider for the collection keyed by the current
            ' application space id.
            Return ElementHighlightDataProvider.Infos(m_AppSpace.Id)
        End Get
    End Property
    Public ReadOnly Property RightGroups() As List(Of SecGroup)
    Public Property SelectedInfo As DataHighlightInfo.DataHighlightInfo


    Public Sub New(ByVal container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As IEventAggregator, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        RegisterCommand("OkCommand", AddressOf OnOK)
        RegisterCommand("CancelCommand", AddressOf OnCancel)
        Dim currentUserId As Integer = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
        ' Only groups whose GroupType is Combined are kept, and the list is not refreshed after
        ' construction.
        RightGroups = DataSec.SelectSecGroups(m_ds, m_AppSpace.Id).Values.ToList.Select(Function(secGroup) secGroup).Where(Function(secGroup) secGroup.GroupType = GroupType.Combined).ToList
    End Sub


    Private Sub OnOK(ByVal param As Object)
        ' Only infos with IsNameEnabled are written; temporary ones are deleted from the data
        ' source, and all others are inserted or updated.
        For Each Info In ElementHighlightDataProvider.Infos(m_AppSpace.Id)
            If Info.IsNameEnabled Then
                If Info.IsTemporary Then
                    TORRANOR.[Module].Common.DataHighlight.DBLayerDataHighlight.DeteleDataHightlightInfo(m_ds, Info)
                Else
                    TORRANOR.[Module].Common.DataHighlight.DBLayerDataHighlight.InsertUpdateDataHighlightInfo(m_ds, Info, m_AppSpace.Id)
                End If
            End If
        Next

        ' Set before the OK event is raised so that handlers of the event see that the dialog
        ' should close.
        m_CloseOnOK = True

        RaiseOKEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub OnCancel(ByVal param As Object)
        RaiseCancelEvent(Me, EventArgs.Empty)
    End Sub


    ''' <summary>
    ''' Returns Nothing when the row is Nothing or has no cells presenter; a cell that is still
    ''' virtualized after scrolling also yields Nothing.
    ''' </summary>
    Public Function GetCell(ByVal grid As DataGrid, ByVal row As DataGridRow, Optional ByVal columnIndex As Integer = 0) As DataGridCell
        If row Is Nothing Then
            Return Nothing
        End If

        Dim presenter As Primitives.DataGridCellsPresenter = FindVisualChild(Of Primitives.DataGridCellsPresenter)(row)
        If presenter Is Nothing Then
            Return Nothing
        End If

        ' try to get the cell but it may possibly be virtualized
        Dim cell As DataGridCell = CType(presenter.ItemContainerGenerator.ContainerFromIndex(columnIndex), DataGridCell)
        If cell IsNot Nothing Then
            Return cell
        End If

        ' now try to bring into view and retrieve the cell
        grid.ScrollIntoView(row, grid.Columns(columnIndex))
        cell = CType(presenter.ItemContainerGenerator.ContainerFromIndex(columnIndex), DataGridCell)

        Return cell

    End Function

    ''' <summary>
    ''' Walks the whole subtree depth first, adding each matching child before its own descendants,
    ''' so parents come ahead of nested matches.
    ''' </summary>
    Public Function FindVisualChildren(Of T As DependencyObject)(ByVal depObj As DependencyObject) As IEnumerable(Of T)
        Dim items As New List(Of T)
        If depObj IsNot Nothing Then
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    items.Add(CType(child, T))
                End If
                For Each item As T In FindVisualChildren(Of T)(child)
                    items.Add(item)
                Next
            Next
        End If

        Return items

    End Function


    ''' <summary>
    ''' Gives the first match in FindVisualChildren order, or Nothing if none exists; the full list
    ''' is still built before the first item is returned.
    ''' </summary>
    Public Function FindVisualChild(Of childItem As DependencyObject)(ByVal obj As DependencyObject) As childItem
        For Each item As childItem In FindVisualChildren(Of childItem)(obj)
            Return item
        Next
        Return Nothing
    End Function

End Class
