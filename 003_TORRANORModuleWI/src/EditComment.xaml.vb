' A WPF user control that edits one text comment inside a host dialog through IDialogUIPart. The
' OK button sets the result flag to True and raises CloseDialog. Cancel raises the same event
' without touching the flag. The host is expected to read Comment and DialogResult after the
' close.
Imports System.Type
Imports System.Windows

Imports TORRANOR.Framework.Core

Partial Public Class EditComment
    Inherits System.Windows.Controls.UserControl
    Implements IDialogUIPart

    Public Event CloseDialog(sender As Object, e As EventArgs) Implements IDialogUIPart.CloseDialog
    ''' <summary>
    ''' Backs DialogResult and starts as False, so it becomes True only through OK or the
    ''' DialogResult setter.
    ''' </summary>
    Private m_Dialogresult As Boolean

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The text box itself is the only storage, so the value is whatever the box holds at the
    ''' moment it is read.
    ''' </summary>
    Public Property Comment As String
        Get
            Return txtComment.Text
        End Get
        Set(value As String)
            txtComment.Text = value
        End Set
    End Property

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        m_Dialogresult = True
        RaiseEvent CloseDialog(Me, EventArgs.Empty)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        ' The flag is left as it is, so a result set to True earlier through DialogResult stays
        ' True after Cancel.
        RaiseEvent CloseDialog(Me, EventArgs.Empty)
    End Sub

    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
        Get
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Sub DialogClosing(sender As Object, e As ComponentModel.CancelEventArgs) Implements IDialogUIPart.DialogClosing
    End Sub

    Public Property DialogResult As Nullable(Of Boolean) Implements IDialogUIPart.DialogResult
        Get
            ' This always returns a Nullable that holds a value, never an empty one.
            Return New Nullable(Of Boolean)(m_Dialogresult)
        End Get
        Set(value As Nullable(Of Boolean))
            m_Dialogresult = value
        End Set
    End Property

    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property

End Class
