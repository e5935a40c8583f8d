' Code-behind that forwards the grid's current selection to a PersonenListeViewModel held in
' DataContext.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System
Imports System.ComponentModel


Public Class ucPersonenListe


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Hands over dgComponents.SelectedItems on each selection change; other DataContext types are
    ''' ignored.
    ''' </summary>
    Private Sub DgComponents_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If TypeOf Me.DataContext Is PersonenListeViewModel Then
            CType(Me.DataContext, PersonenListeViewModel).SelectedRows = dgComponents.SelectedItems
        End If
    End Sub
End Class
