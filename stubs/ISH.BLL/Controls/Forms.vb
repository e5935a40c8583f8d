' Stand-in for the host's WinForms windows and controls that TORRANOR opens: the process
' document list ISH.BLL.FProzessDocList (a dialog around the given contract list view), the
' document window ISH.BLL.DRARALIO.FDoc (the files of a document folder) and the grid
' ISH.ISH_DataGridView.
Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports System.Windows.Forms.Integration
Imports ISH.XMLStructure

Namespace ISH.BLL

    ''' <summary>A dialog around the given view (a WinForms control or a WPF element) with OK and Cancel.</summary>
    Public Class FProzessDocList
        Inherits Form

        Public Sub New(view As Object)
            Text = "Prozessdokumente"
            Dim content As Control = TryCast(view, Control)
            If content Is Nothing Then content = New ElementHost() With {.Child = CType(view, System.Windows.UIElement)}
            content.Dock = DockStyle.Fill
            Dim cmdOK As New Button() With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            Dim cmdCancel As New Button() With {.Text = "Abbrechen", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
            Controls.Add(content)
            Controls.Add(cmdOK)
            Controls.Add(cmdCancel)
            AcceptButton = cmdOK
            CancelButton = cmdCancel
        End Sub
    End Class

End Namespace

Namespace ISH.BLL.DRARALIO

    ''' <summary>The documents of a folder: a double click opens a file.</summary>
    Public Class FDoc
        Inherits Form

        Private ReadOnly lstFiles As New ListBox() With {.Dock = DockStyle.Fill}
        Private ReadOnly m_Folder As String

        Public Sub New(ds As ISHDataSource, pluginManager As Object, categoryId As Object, documentId As Object,
                       edmsWhere As String, editable As Boolean, documentFolder As String)
            m_Folder = documentFolder
            Text = "Dokumente"
            Controls.Add(lstFiles)
            If Directory.Exists(documentFolder) Then
                lstFiles.Items.AddRange(Directory.GetFiles(documentFolder).Select(Function(f) Path.GetFileName(f)).ToArray())
            End If
            AddHandler lstFiles.DoubleClick, Sub()
                                                 If lstFiles.SelectedItem IsNot Nothing Then Process.Start(Path.Combine(m_Folder, lstFiles.SelectedItem.ToString()))
                                             End Sub
        End Sub
    End Class

End Namespace

Namespace ISH

    Public Class ISH_DataGridView
        Inherits DataGridView
    End Class

End Namespace
