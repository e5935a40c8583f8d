''' <summary>
''' Asks for the year to bill, to book or to delete. OK and Cancel close the dialog with their
''' DialogResult.
''' </summary>
Public Class dVerrechnen
    Inherits System.Windows.Forms.Form

    Private m_Year As New System.Windows.Forms.NumericUpDown With {.Minimum = 1900, .Maximum = 9999}

    Public Sub New()
        LayOut(Me, "Verrechnen ...", m_Year)
    End Sub

    ''' <summary>
    ''' Puts the input with an OK and a Cancel button on a small fixed dialog.
    ''' </summary>
    Friend Shared Sub LayOut(dlg As System.Windows.Forms.Form, text As String, input As System.Windows.Forms.Control)
        Dim cmdOK As New System.Windows.Forms.Button With {.Text = "OK", .DialogResult = System.Windows.Forms.DialogResult.OK, .Location = New System.Drawing.Point(90, 45)}
        Dim cmdCancel As New System.Windows.Forms.Button With {.Text = "Abbrechen", .DialogResult = System.Windows.Forms.DialogResult.Cancel, .Location = New System.Drawing.Point(175, 45)}
        input.Location = New System.Drawing.Point(12, 12)
        dlg.Text = text
        dlg.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        dlg.ClientSize = New System.Drawing.Size(260, 80)
        dlg.Controls.AddRange({input, cmdOK, cmdCancel})
        dlg.AcceptButton = cmdOK
        dlg.CancelButton = cmdCancel
    End Sub

    Public Property Year As Integer
        Get
            Return CInt(m_Year.Value)
        End Get
        Set(value As Integer)
            m_Year.Value = value
        End Set
    End Property
End Class
