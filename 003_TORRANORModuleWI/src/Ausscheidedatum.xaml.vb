' Dialog content that asks the user for a date. OK validates the date and closes with a positive
' result, while Cancel just closes. The hosting dialog hears about both through the CloseDialog
' event and then reads DialogResult. The view model is simply this control's DataContext.
Imports System.Windows.Controls
Imports System.ComponentModel
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure

Public Class Ausscheidedatum
    Inherits UserControl
    Implements IDialogUIPart

#Region "Member"
    Private m_ds As ISHDataSource
#End Region

    Public Sub New(ds As ISHDataSource)

        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = ds
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The date check and the positive result apply only while the button's caption is
        ' "Starten". With any other caption the click closes the dialog without touching
        ' DialogResult.
        If cmdOK.Content = "Starten" Then
            If datLastNext.SelectedDate Is Nothing Then
                MsgBox("Bitte geben Sie ein gültiges Datum ein.", MsgBoxStyle.Exclamation, "Gerät ausscheiden...")
                ' Leaving here keeps the dialog open so the user can still pick a date.
                Exit Sub
            Else
                DialogResult = True
            End If

        End If
        RaiseEvent CloseDialog(Me, EventArgs.Empty)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent CloseDialog(Me, EventArgs.Empty)
    End Sub

#Region "Implemented Interface IDialogUIPart"
    Public Event CloseDialog(ByVal sender As Object, ByVal e As System.EventArgs) Implements IDialogUIPart.CloseDialog

    ''' <summary>
    ''' Both accessors are empty, so reading always gives False and assignments are discarded.
    ''' </summary>
    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
        Get
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Sub DialogClosing(ByVal sender As Object, ByVal e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
        ' Nothing to do in this class.
    End Sub

    ''' <summary>
    ''' The backing field is a plain Boolean, so DialogResult never reads as Nothing. It starts as
    ''' False, and assigning Nothing stores False.
    ''' </summary>
    Private m_DlgResult As Boolean
    Public Property DialogResult() As System.Nullable(Of Boolean) Implements IDialogUIPart.DialogResult
        Get
            Return m_DlgResult
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            m_DlgResult = value
        End Set
    End Property

    Public Property ViewModel() As Object Implements IDialogUIPart.ViewModel
        Get
            Return MyBase.DataContext
        End Get
        Set(ByVal value As Object)
            MyBase.DataContext = value
        End Set
    End Property
#End Region

End Class
