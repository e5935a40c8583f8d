' Presents the non-deleted storage locations from the data source in a combo box and preselects
' the first one flagged as default. The host can call SetLiegID to move the selection by RKV_ID
' prefix, then reads SelectedLager after CloseDialog fires. OK sets DialogResult to True first;
' Cancel leaves it unchanged.
Imports System.ComponentModel
Imports System.Windows

Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc

Public Class LagerSelector
    Implements IDialogUIPart

    Public ReadOnly Property SelectedLager() As DataRowView
        Get
            ' Nothing when no row is selected, for example when no row is flagged default and the
            ' user picked none.
            Return cmbLager.SelectedItem
        End Get
    End Property


    Public Sub New(ByVal ds As ISHDataSource)
        InitializeComponent()
        CloseOnOK = True
        Dim dv As DataView = DBLayerITDoc.SelectLager(ds).DefaultView
        ' The filter is set before binding and before the default scan, so deleted rows are
        ' neither listed nor preselected.
        dv.RowFilter = "IsDeleted=0"
        cmbLager.ItemsSource = dv
        For Each drv As DataRowView In dv
            If CType(drv.Item("IsDefault"), Boolean) Then
                cmbLager.SelectedItem = drv
                Exit For
            End If
        Next
    End Sub

    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog

    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK

    Public Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing

    End Sub

    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult

    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        DialogResult = True
        RaiseEvent CloseDialog(sender, e)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        RaiseEvent CloseDialog(sender, e)
    End Sub

    Public Sub SetLiegID(LiegID As String)
        ' Walks the filtered view, so deleted rows can never be chosen here.
        For Each row As DataRowView In cmbLager.ItemsSource
            ' A prefix match: callers pass a six-character site code, so "12" selects the first
            ' row whose RKV_ID starts with "12", such as "123". If nothing matches, the current
            ' selection stays.
            If row("RKV_ID").ToString.StartsWith(LiegID, StringComparison.Ordinal) Then
                cmbLager.SelectedItem = row
                Exit For
            End If
        Next
    End Sub
End Class
