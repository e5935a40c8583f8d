' Code-behind for a dialog part whose Cancel and OK button clicks are passed, with their sender
' and routed arguments, to the inherited DialogUIPart OnCancel and OnOK handlers.
Imports System.Windows.Controls
Imports ish.oes.ItemHandling.DOCXExtension
Imports TORRANOR.Framework.Core

Partial Public Class MTExtendedAssigns
    Inherits DialogUIPart

#Region "Constructor"

#End Region

#Region "Eventhandler"
    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OnCancel(sender, e)
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        OnOK(sender, e)
    End Sub
#End Region


End Class
