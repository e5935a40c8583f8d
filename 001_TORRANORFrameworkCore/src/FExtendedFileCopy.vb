Imports System.Windows.Forms

''' <summary>
''' Dialog zur Wahl des Zielordners, auf den ein Dokumentenverweis gelegt wird.
''' </summary>
Public Class FExtendedFileCopy
    Inherits Form

    ''' <summary>
    ''' Created with the form and handed out by ExtendedFileCopy. ZielOrdner is written only when
    ''' the form closes with OK.
    ''' </summary>
    Private m_ExtendedFileCopy As New ISH.ExtendedFileCopy()
    Private m_Folder As New TextBox With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Ordnerverweis hinzufügen..."
        Width = 500
        Height = 110
        Dim browse As New Button With {.Text = "...", .Dock = DockStyle.Right, .Width = 30}
        AddHandler browse.Click, AddressOf OnBrowse
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
        Dim cancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
        Dim folderRow As New Panel With {.Dock = DockStyle.Top, .Height = 24}
        folderRow.Controls.Add(m_Folder)
        ' Docking lays out the last-added control first. The right-docked button therefore claims
        ' its 30 units before the Fill text box takes the remaining width.
        folderRow.Controls.Add(browse)
        Dim buttonRow As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
        buttonRow.Controls.Add(ok)
        ' Cancel is added last, so it docks first and sits at the far right, with OK to its left.
        buttonRow.Controls.Add(cancel)
        Controls.Add(folderRow)
        Controls.Add(buttonRow)
        ' Enter presses OK and Esc presses Abbrechen. Both buttons set the form's DialogResult,
        ' which closes the form when it is shown modally.
        AcceptButton = ok
        CancelButton = cancel
    End Sub

    ''' <summary>
    ''' Holds the chosen folder as ZielOrdner once the dialog is confirmed.
    ''' </summary>
    Public ReadOnly Property ExtendedFileCopy As ISH.ExtendedFileCopy
        Get
            Return m_ExtendedFileCopy
        End Get
    End Property

    Private Sub OnBrowse(sender As Object, e As EventArgs)
        ' Browsing starts at the path already typed. Using disposes the folder dialog afterwards.
        Using dialog As New FolderBrowserDialog With {.SelectedPath = m_Folder.Text}
            If dialog.ShowDialog(Me) = DialogResult.OK Then m_Folder.Text = dialog.SelectedPath
        End Using
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' DialogResult is read while the form is closing, so the text is copied only when OK
        ' closed it. The path is not checked, so empty or missing folders are stored as typed.
        If DialogResult = DialogResult.OK Then m_ExtendedFileCopy.ZielOrdner = m_Folder.Text
        MyBase.OnFormClosing(e)
    End Sub

End Class
