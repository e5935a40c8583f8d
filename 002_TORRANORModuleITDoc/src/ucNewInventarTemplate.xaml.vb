' Dialog part for entering the product id and name of a new inventory template. OK rejects empty
' input and, when the DataContext is the create view model, any id it already knows. It then sets
' DialogResult to True and raises the close event. Cancel raises the same event without setting
' DialogResult.
Imports System.Windows
Imports TORRANOR.Framework.Core

Public Class ucNewInventarTemplate
    Inherits DialogUIPart

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property ProdId As String
        Get
            Return txtProdId.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property ProdName As String
        Get
            Return txtName.Text.Trim()
        End Get
    End Property

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub NewElement_CloseDialog(sender As Object, e As EventArgs) Handles MyBase.CloseDialog
    End Sub

    Private Sub NewElement_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        ' Both properties are trimmed, so input made only of spaces counts as empty.
        If ProdId = String.Empty OrElse ProdName = String.Empty Then
            MsgBox("Prod-Id oder Name darf nicht leer sein.", MsgBoxStyle.Exclamation, "Inventarvorlage anlegen...")
            Return
        End If

        ' The duplicate check only runs for this view model type; with any other DataContext,
        ' every non-empty id is accepted.
        If TypeOf DataContext Is VELDALIXCreateInventarViewModel Then
            If DirectCast(DataContext, VELDALIXCreateInventarViewModel).TemplateProdExists(ProdId) Then
                MsgBox("Prod-Id ist bereits vorhanden.", MsgBoxStyle.Exclamation, "Inventarvorlage anlegen...")
                Return
            End If
        End If

        ' DialogResult is set before the close event is raised, so a host reading it on close sees
        ' True.
        DialogResult = True
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub
End Class
