''' <summary>
''' Takes the TÜV numbers to reserve as free text.
''' </summary>
Partial Public Class FTUEVInput
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property TuevNumbers As String
        Get
            Return txtNumbers.Text
        End Get
    End Property

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
