' Code-behind for a dialog with two tabs of water-data grids, one for existing entries and one for
' new plants. It takes part in the dialog framework through IDialogUIPart, where ViewModel is
' simply the DataContext. Context-menu handlers set the "uebernahme" flag on every row of the grid
' in the visible tab. Switching tabs rebinds the Filterbox to the view-model DataView that matches
' that tab.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Data
Imports TORRANOR.Framework.Core
Imports ISH.LogHandler
Imports ISH.Wpf.Controls

''' <summary>
''' Interaktionslogik für Wasserdaten.xaml
''' </summary>
Public Class Wasserdaten
	Implements IDialogUIPart
	Public Event CloseDialog As System.EventHandler Implements TORRANOR.Framework.Core.IDialogUIPart.CloseDialog

	Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK


	''' <summary>
	''' Nothing is checked here, so closing is never cancelled from this part.
	''' </summary>
	Public Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
	End Sub

	Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult

	''' <summary>
	''' Because this is the DataContext, the XAML bindings and the path-only bindings set in
	''' TabControl_SelectionChanged resolve against whatever object is assigned here.
	''' </summary>
	Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
		Get
			Return Me.DataContext
		End Get
		Set(value As Object)
			Me.DataContext = value
		End Set
	End Property

	Private Sub MenuItemAlle(sender As Object, e As Windows.RoutedEventArgs)
		Try
			' 1 sets the flag to True on every row; MenuItemKeine passes 0 to clear it.
			ZeilenMarkieren(1)
		Catch ex As Exception
			LogError(GetType(Wasserdaten), "Fehler bei Alle auswählen", ex)
		End Try
	End Sub

	Private Sub MenuItemKeine(sender As Object, e As Windows.RoutedEventArgs)
		Try
			ZeilenMarkieren(0)
		Catch ex As Exception
			LogError(GetType(Wasserdaten), "Fehler bei Keine auswählen", ex)
		End Try
	End Sub
	''' <summary>
	''' Setzt die Übernahme-Markierung der Zeilen im ausgewählten Tab
	''' </summary>
	''' <param name="Selected">Wert auf den die Zeilen gesetzt werden sollen.</param>
	Private Sub ZeilenMarkieren(ByVal Selected As Integer)
		' Only the grid of the selected tab is changed; with neither tab selected nothing happens.
		' A value other than 0 or 1 leaves every row as it was.
		If TabNeue.IsSelected Then
			For i = 0 To dgWasserdaten_neueAnlagen.Items.Count - 1
				' Each item must be a DataRowView or the cast throws, which the menu handler logs.
				' Writing through the row view changes the underlying row, which the save commands
				' read back through the same DataView.
				Dim ZeileMarkieren As DataRowView = dgWasserdaten_neueAnlagen.Items(i)
				If Selected = 0 Then
					ZeileMarkieren("uebernahme") = False
				ElseIf Selected = 1 Then
					ZeileMarkieren("uebernahme") = True
				Else

				End If
			Next
		ElseIf TabErst.IsSelected Then
			For i = 0 To dgWasserdaten.Items.Count - 1
				Dim ZeileMarkieren As DataRowView = dgWasserdaten.Items(i)
				If Selected = 0 Then
					ZeileMarkieren("uebernahme") = False
				ElseIf Selected = 1 Then
					ZeileMarkieren("uebernahme") = True
				Else

				End If
			Next
		End If
	End Sub

	Private Sub TabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControl.SelectionChanged
		Try
			If TabNeue.IsSelected = True Then
				' A path-only binding has no explicit source, so it resolves against the
				' DataContext, the view model. The filter box then works on the view shown in the
				' visible tab.
				Filterbox.SetBinding(DataViewFilter.DataSourceProperty, New Binding("WasserdatenViewNeueAnlage"))
			End If
			If TabErst.IsSelected = True Then
				Filterbox.SetBinding(DataViewFilter.DataSourceProperty, New Binding("WasserdatenView"))
			End If
		Catch ex As Exception
			ShowError(GetType(Wasserdaten), " " & vbNewLine & ex.Message, ex)
		End Try
	End Sub
End Class
