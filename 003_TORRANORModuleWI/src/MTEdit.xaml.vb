Imports System.Windows.Controls
Imports TORRANOR.Framework.Core

Partial Public Class MTEdit
    Inherits DialogUIPart

    ''' <summary>
    ''' Below are wrappers for OK and Cancel implementations of DialogUIPart ''
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        ' Forwards the click to the DialogUIPart base OnOK, passing the original sender and
        ' routed event args unchanged.
        OnOK(sender, e)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OnCancel(sender, e)
    End Sub


End Class
