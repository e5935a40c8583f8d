''' <summary>
''' Asks who fixed a defect of a medical device, when, and with which comment.
''' </summary>
Partial Public Class FPatchMangel
    Inherits Window

    Public Sub New()
        InitializeComponent()
        ' The date picker starts on today's date.
        datBehobenAm.SelectedDate = Date.Today
    End Sub

    Public Property Behoben As Boolean
        Get
            ' IsChecked is a nullable Boolean, so comparing it with True turns an unset box into
            ' False.
            Return chkBehoben.IsChecked = True
        End Get
        Set(value As Boolean)
            chkBehoben.IsChecked = value
        End Set
    End Property

    Public ReadOnly Property BehobenAm As Date
        Get
            ' If the user clears the date, this falls back to today instead of returning Nothing.
            Return If(datBehobenAm.SelectedDate, Date.Today)
        End Get
    End Property

    Public ReadOnly Property PNR As String
        Get
            Return txtPNR.Text
        End Get
    End Property

    Public ReadOnly Property Comment As String
        Get
            Return txtComment.Text
        End Get
    End Property

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        ' In WPF, setting DialogResult closes the window, and ShowDialog then returns True.
        DialogResult = True
    End Sub
End Class
