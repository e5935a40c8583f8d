' Builds a DataGrid whose columns mirror the bindable GridColumns collection. A property listener
' notices when GridColumns is replaced and moves the CollectionChanged subscription to the new
' collection. Every change to either one clears the grid's columns and adds the current ones again
' in order. The property listener is attached in the constructor and removed on Unloaded. On a
' later Loaded it is attached again and the columns are resynchronised.
Imports ISH.BLL
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.InteropServices

Public Class ObjectListGrid
    Inherits DataGrid
    Public Shared GridColumnsProperty As DependencyProperty = DependencyProperty.Register(
                "GridColumns", GetType(ObservableCollection(Of DataGridColumn)), GetType(ObjectListGrid))
    Public Property GridColumns As ObservableCollection(Of DataGridColumn)
        Get
            Return GetValue(GridColumnsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of DataGridColumn))
            SetValue(GridColumnsProperty, value)
        End Set
    End Property
    Private _columnsSource As ObservableCollection(Of DataGridColumn)
    ''' <summary>
    ''' Records whether the property listener is attached, so Loaded and Unloaded each add or remove
    ''' it at most once.
    ''' </summary>
    Private _gridColumnsHooked As Boolean
    ''' <summary>
    ''' Hooking here means the first Loaded returns early and a GridColumns value set in XAML is
    ''' applied as soon as it is assigned.
    ''' </summary>
    Public Sub New()
        Dim d As DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(ObjectListGrid.GridColumnsProperty, GetType(ObjectListGrid))
        If (d IsNot Nothing) Then
            d.AddValueChanged(Me, New EventHandler(AddressOf OnGridColumnsPropertyChanged))
            _gridColumnsHooked = True
        End If
        AddHandler Me.Loaded, AddressOf OnGridLoaded
        AddHandler Me.Unloaded, AddressOf OnGridUnloaded
        CreateContextMenu()
    End Sub
    ''' <summary>
    ''' After an unload, the listener is attached again and the columns are rebuilt at once, so
    ''' changes made to GridColumns while unloaded still show.
    ''' </summary>
    Private Sub OnGridLoaded(sender As Object, e As RoutedEventArgs)
        If _gridColumnsHooked Then Return
        Dim d As DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(ObjectListGrid.GridColumnsProperty, GetType(ObjectListGrid))
        If (d IsNot Nothing) Then
            d.AddValueChanged(Me, New EventHandler(AddressOf OnGridColumnsPropertyChanged))
            _gridColumnsHooked = True
            OnGridColumnsPropertyChanged(Me, EventArgs.Empty)
        End If
    End Sub
    Private Sub OnGridUnloaded(sender As Object, e As RoutedEventArgs)
        If Not _gridColumnsHooked Then Return
        Dim d As DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(ObjectListGrid.GridColumnsProperty, GetType(ObjectListGrid))
        If (d IsNot Nothing) Then
            d.RemoveValueChanged(Me, New EventHandler(AddressOf OnGridColumnsPropertyChanged))
            _gridColumnsHooked = False
        End If
    End Sub
    Public Sub OnGridColumnsPropertyChanged(sender As Object, e As System.EventArgs)
        Try
            ' Removing from the previous collection first means no collection keeps this handler
            ' or carries it twice. If GridColumns is Nothing, the catch leaves the current columns as they are.
            If _columnsSource IsNot Nothing Then
                RemoveHandler _columnsSource.CollectionChanged, AddressOf OnGridColumnsCollectionChanged
            End If
            _columnsSource = GridColumns
            AddHandler GridColumns.CollectionChanged, AddressOf OnGridColumnsCollectionChanged
            ' The rebuild ignores its arguments, so Nothing is enough to run it directly.
            OnGridColumnsCollectionChanged(Me, Nothing)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds all columns instead of applying the single change. If GridColumns is Nothing, Clear
    ''' has already run and the grid ends up with no columns.
    ''' </summary>
    Private Sub OnGridColumnsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Try
            Me.Columns.Clear()
            For Each col In GridColumns
                Me.Columns.Add(col)
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Each grid gets its own menu with one sort entry, created once per instance.
    ''' </summary>
    Private Sub CreateContextMenu()
        Me.ContextMenu = New ContextMenu
        Dim item As New System.Windows.Controls.MenuItem
        item.Header = "Spalte sortieren"
        Me.ContextMenu.Items.Add(item)
    End Sub
    Private Sub OnItemClicked(sender As Object, e As System.Windows.RoutedEventArgs)

    End Sub
End Class
