' Passes a double-click on the list to the bound ucVertragAssignViewModel, and does nothing when
' the DataContext is missing or of another type.
Imports System.Windows.Input
Imports ADECommon
Imports TORRANOR.Framework.Core

''' <summary>
''' Interaction logic for ucVertragAssignView.xaml
''' </summary>
Partial Public Class ucVertragAssignView

#Region "Switch"
    Private Sub lstListView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If Me.DataContext Is Nothing OrElse Not TypeOf (Me.DataContext) Is ucVertragAssignViewModel Then Exit Sub


            CType(Me.DataContext, ucVertragAssignViewModel).Row_DoubleClick()
    End Sub
#End Region
End Class
