Imports System.Windows

''' <summary>
''' Dialog to pick elements from the object tree of an app space; its view model is an
''' ElementSelectorViewModel, which gets the tree once the dialog is loaded.
''' </summary>
Public Class ElementSelector

    Private Sub ElementSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim selectorViewModel = TryCast(ViewModel, ElementSelectorViewModel)
        If selectorViewModel IsNot Nothing AndAlso selectorViewModel.ObjectTree Is Nothing Then selectorViewModel.ObjectTree = trvElements
    End Sub

End Class
