' The view moves its PropertyChanged subscription from the old MTDefinitionsTreeViewModel to the
' new one whenever its DataContext changes. When the view model reports SELECTEDNODE_SCROLLINTO,
' it scrolls trvDefs so that the selected item becomes visible.
Imports TORRANOR.Framework.Core
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.Wpf.Controls.TreeGrid
Imports System.ComponentModel


Public Class MTDefinitionsTree
	Inherits DialogUIPart

	Public Sub New()
		' Initialisierung
		InitializeComponent()

	End Sub

	Private Sub MTDefinitionsTree_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		'Change in Selected Item on DataContext change
		If TypeOf e.OldValue Is MTDefinitionsTreeViewModel Then
			' Unsubscribing from the old view model stops it from driving this view's scrolling
			' after it has been replaced.
			RemoveHandler CType(e.OldValue, MTDefinitionsTreeViewModel).PropertyChanged, AddressOf OnDataContextPropertyChanged
		End If
		If TypeOf Me.DataContext Is MTDefinitionsTreeViewModel Then
			AddHandler CType(Me.DataContext, MTDefinitionsTreeViewModel).PropertyChanged, AddressOf OnDataContextPropertyChanged
		End If
	End Sub

	Private Sub OnDataContextPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		'When Property of ViewModel changes
		Dim propName As String = e.PropertyName.ToUpper
		Select Case propName
			Case "SELECTEDNODE_SCROLLINTO"
				' trvDefs is cast to ListBox, and ScrollIntoView targets whatever item is selected
				' at the time the event arrives.
				CType(Me.trvDefs, ListBox).ScrollIntoView(CType(Me.trvDefs, ListBox).SelectedItem)
		End Select
	End Sub

End Class
