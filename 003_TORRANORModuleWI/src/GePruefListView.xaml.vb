' Hands the grid's current selection to the list view model whenever the selection changes,
' provided the view's DataContext is that model.
Option Explicit On
Option Infer On

Imports System.Windows.Controls

''' <summary>
''' Interaction logic for GePruefListView.xaml
''' </summary>
Partial Public Class GePruefListView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub dgEPruef_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not Me.DataContext Is Nothing AndAlso TypeOf Me.DataContext Is GePruefListViewModel Then
            DirectCast(Me.DataContext, GePruefListViewModel).SelectedEPruefRows = Me.dgEPruef.SelectedItems
        End If
    End Sub
End Class
