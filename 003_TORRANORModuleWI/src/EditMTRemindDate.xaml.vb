' Serves as a dialog part that reports its result to a host through the IDialogUIPart contract. OK
' stores True and raises CloseDialog, while Cancel raises CloseDialog without touching the result,
' so the host reads DialogResult after the event.
Imports System.ComponentModel

''' <summary>
''' Interaction logic for EditMTRemindDate.xaml
''' </summary>
Partial Public Class EditMTRemindDate
    Implements TORRANOR.Framework.Core.IDialogUIPart

    Public Event CloseDialog As System.EventHandler Implements TORRANOR.Framework.Core.IDialogUIPart.CloseDialog

    Sub New()
        InitializeComponent()

    End Sub

    Private Sub cmdOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        m_Dialogresult = True
        RaiseEvent CloseDialog(Me, EventArgs.Empty)

    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The result is left as it was, which stays False unless OK was clicked or DialogResult
        ' was set earlier.
        RaiseEvent CloseDialog(Me, EventArgs.Empty)

    End Sub

    Public Overloads Property CloseOnOK As Boolean Implements TORRANOR.Framework.Core.IDialogUIPart.CloseOnOk
        Get

        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Sub DialogClosing(ByVal sender As Object, ByVal e As CancelEventArgs) Implements TORRANOR.Framework.Core.IDialogUIPart.DialogClosing

    End Sub

    Public Property DialogResult As System.Nullable(Of Boolean) Implements TORRANOR.Framework.Core.IDialogUIPart.DialogResult
        Get
            Return m_Dialogresult
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            m_Dialogresult = value
        End Set
    End Property
    ''' <summary>
    ''' The backing field is a plain Boolean, so DialogResult reads back only True or False,
    ''' starting at False.
    ''' </summary>
    Dim m_Dialogresult As Boolean
    Public Property ViewModel As Object Implements TORRANOR.Framework.Core.IDialogUIPart.ViewModel
        Get
            Return Nothing
        End Get
        Set(value As Object)

        End Set
    End Property

End Class
