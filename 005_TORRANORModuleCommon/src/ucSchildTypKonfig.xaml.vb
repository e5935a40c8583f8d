' Code-behind for the sign type configuration view: it binds to a SchildTypKonfigViewModel and
' handles the delete links of the type grid and the configuration grid. Each delete first asks the
' view model whether the selected row is still unused, then deletes it and reloads the affected
' table so the grids match the data source.
Imports System.Windows
Imports TORRANOR.Framework.Core

Partial Public Class ucSchildTypKonfig
    Inherits System.Windows.Controls.UserControl
    Implements IDialogUIPart

#Region "Data"
    Dim m_ViewModel As SchildTypKonfigViewModel
    Private Sub LinkDelete_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            If CanDeleteConfig() Then
                Dim row As DataRowView
                row = Me.dgvConfig.SelectedItem
                Me.ViewModel.DeleteSchildTypConfig(row("SCHILDTYPID"), row("JAHR"))
                ' Reloads the configuration of the currently selected type so the deleted year
                ' disappears from the grid.
                m_ViewModel.LoadSchildTypeConfig(m_ViewModel.SelectedSchildType.Row("ID"))
            End If
        Catch ex As Exception
            MsgBox("Fehler beim löschen der Konfiguration!" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation, "Löschen ...")
        End Try
    End Sub
    Private Sub SchildTypDelete_Clicked(sender As Object, e As RoutedEventArgs)
        Try
            If CanDeleteSchildTyp() Then
                Dim row As DataRowView
                row = Me.dgvSchildTypen.SelectedItem
                m_ViewModel.DeleteSchildTyp(row("ID"))
                ' Reloading the types reselects the first row and so also reloads that type's
                ' configuration.
                m_ViewModel.LoadSchildTypen()
            End If
        Catch ex As Exception
            MsgBox("Fehler beim löschen der Konfiguration!" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation, "Löschen ...")
        End Try
    End Sub
    Private Function CanDeleteConfig()
        Dim b As Boolean = False

        Try
            Dim row As DataRowView
            row = Me.dgvConfig.SelectedItem
            If Not row Is Nothing Then
                ' A configuration can be deleted only when a row is selected and IsKostenReadOnly
                ' is False; since that check reports True on errors, and any other exception
                ' leaves b False, failures block deletion.
                b = Not m_ViewModel.IsKostenReadOnly(row("SCHILDTYPID"), row("JAHR"))
            End If
        Catch ex As Exception

        End Try

        Return b
    End Function
    Private Function CanDeleteSchildTyp()
        Dim b As Boolean = False

        Try
            Dim row As DataRowView
            row = Me.dgvSchildTypen.SelectedItem
            If Not row Is Nothing Then
                b = m_ViewModel.CanDeleteSchildTyp(row("ID"))
            End If
        Catch ex As Exception

        End Try

        Return b
    End Function
#End Region

#Region "IDialogUIPart"
    Public Event CloseDialog(ByVal sender As Object, ByVal e As System.EventArgs) Implements TORRANOR.Framework.Core.IDialogUIPart.CloseDialog
    Public Property CloseOnOK As Boolean Implements TORRANOR.Framework.Core.IDialogUIPart.CloseOnOK
    Public Sub DialogClosing(sender As Object, e As System.ComponentModel.CancelEventArgs) Implements TORRANOR.Framework.Core.IDialogUIPart.DialogClosing

    End Sub
    Public Property DialogResult As Boolean? Implements TORRANOR.Framework.Core.IDialogUIPart.DialogResult
#End Region

#Region "IUIPart"
    Public Property ViewModel As Object Implements TORRANOR.Framework.Core.IDialogUIPart.ViewModel
        Get
            Return m_ViewModel
        End Get
        Set(value As Object)
            m_ViewModel = CType(value, SchildTypKonfigViewModel)
            ' Setting DataContext makes the XAML bindings resolve against the view model; a value
            ' of another type makes CType throw.
            MyBase.DataContext = m_ViewModel
        End Set
    End Property
#End Region
End Class
