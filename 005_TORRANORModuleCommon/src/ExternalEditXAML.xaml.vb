' Edits a XAML text either directly in a text box or in an external program, and hands the result
' back to the dialog host through XAMLContent. Loaded copies XAMLContent into the text box. The
' save button copies the text back and raises CloseDialog. cmdEdit_Click writes the content to a
' fixed temporary file, records the file's path and write time, and then runs an editor and blocks
' this control until the editor exits. DialogClosing compares the file's write time with the
' recorded one and reloads the content when the file is newer, so an external edit replaces
' whatever was taken from the text box.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports Microsoft.Win32
Imports ISH.PlugInLib

Partial Public Class ExternalEditXAML
    Inherits UserControl
    Implements IDialogUIPart


#Region "Member..."

    ''' <summary>
    ''' Holds the value exchanged with the host. It is set by the property, by the save button, and
    ''' by the reload in DialogClosing.
    ''' </summary>
    Private m_XAMLContent As String
    ''' <summary>
    ''' Path of the temp file from the last external edit. It stays empty until cmdEdit_Click has
    ''' run, which makes DialogClosing do nothing.
    ''' </summary>
    Private m_XAMLFile As String = String.Empty
    ''' <summary>
    ''' Write time of the temp file as "yyyyMMddHHmmss", taken right after the content was written.
    ''' </summary>
    Private m_FileDate As String = String.Empty
    Private m_File2CleanUp As New Generic.List(Of String)

#End Region


#Region "IDialogUIPart Implementation"

    ''' <summary>
    ''' CloseOnOK
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CloseOnOK() As Boolean Implements TORRANOR.Framework.Core.IDialogUIPart.CloseOnOK
        Get
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Closedialog
    ''' </summary>
    ''' <remarks></remarks>
    Public Event CloseDialog(ByVal sender As Object, ByVal e As System.EventArgs) Implements TORRANOR.Framework.Core.IDialogUIPart.CloseDialog

    ''' <summary>
    ''' viewmodel
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ViewModel() As Object Implements TORRANOR.Framework.Core.IDialogUIPart.ViewModel
        Get
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property

    ''' <summary>
    ''' DialogResult
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DialogResult As Boolean? Implements TORRANOR.Framework.Core.IDialogUIPart.DialogResult
        Get
        End Get
        Set(value As Boolean?)
        End Set
    End Property

#End Region

#Region "Dialog Functions"

    ''' <summary>
    ''' Prüfen ob alles gespeichert
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
        If m_XAMLFile <> String.Empty Then
            If System.IO.File.Exists(m_XAMLFile) Then
                ' The fixed-width digit strings compare in time order, so a string comparison is
                ' enough. The resolution is whole seconds.
                If (New System.IO.FileInfo(m_XAMLFile).LastWriteTime.ToString("yyyyMMddHHmmss") > m_FileDate) Then
                    ' Only XAMLContent is updated here. The text box keeps its old text.
                    m_XAMLContent = System.IO.File.ReadAllText(m_XAMLFile)
                End If
            End If

        End If

    End Sub
#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' XAML als String
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property XAMLContent As String
        Get
            Return m_XAMLContent
        End Get
        Set(value As String)
            m_XAMLContent = value
        End Set
    End Property

#End Region

#Region "Private functions"

    ''' <summary>
    ''' TextContent laden
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ExternalEditXAML_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' When the new text differs, setting Text raises TextChanged and so enables the save
        ' button.
        txtXAML.Text = XAMLContent
    End Sub

    ''' <summary>
    ''' Wenn Änderungen vorgenommen, aktivieren
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtXAML_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtXAML.TextChanged
        ' Any change to the text, including the one made on load, enables saving.
        cmdSaveXAML.IsEnabled = True
    End Sub

    ''' <summary>
    ''' An Aufrufenden zurückgeben
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdSaveXAML_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdSaveXAML.Click
        m_XAMLContent = txtXAML.Text
        RaiseEvent CloseDialog(Me, EventArgs.Empty)
    End Sub


    ''' <summary>
    ''' Bearbeiten
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdEdit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' In Visual Basic, Nothing equals String.Empty here, so content that was never set also
        ' gets the empty template.
        If m_XAMLContent = String.Empty Then
            ' A minimal root element with the WPF presentation and XAML namespaces gives the
            ' editor a valid document to start from.
            m_XAMLContent = "<UserControl xmlns = ""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" xmlns:x = ""http://schemas.microsoft.com/winfx/2006/xaml""></UserControl>"
        End If
#Region "Copy Files & Items to TempFolder"
        Dim XAMLFile = CreateTemplateFolderWithItems()
        If optUserdefined.IsChecked Then
            If System.IO.File.Exists(txtUserdefined.Text) Then
                ' The file path is quoted so that paths with spaces reach the program as one
                ' argument.
                StartAndWatchProcess(Me.txtUserdefined.Text, """" & XAMLFile & """")
            Else
                MsgBox("Es wurde kein Programm zur Bearbeitung gewählt, oder es wurde nicht gefunden!", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Bearbeiten...")
            End If
        Else
            Dim VisualStudioPath As String = ""
            Try
                ' If the key or value is missing, the call throws. The empty Catch then leaves the
                ' path empty, which selects the fallback below.
                VisualStudioPath = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\VisualStudio\9.0", False).GetValue("InstallDir")
            Catch ex As Exception
            End Try
            If VisualStudioPath <> String.Empty Then
                StartAndWatchProcess(IO.Path.Combine(VisualStudioPath, "devenv.exe"), """" & XAMLFile & """")
            Else
                ' Without a known install path the XAML file is started through its shell file
                ' association.
                StartAndWatchProcess(XAMLFile, "")
            End If
        End If
#End Region

    End Sub


    ''' <summary>
    ''' Programm zur Bearbeitung wählen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdChooseProgramm_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdChooseProgramm.Click
        Dim dlg As New OpenFileDialog With {.Filter = "Programme (*.exe)|*.exe"}
        If dlg.ShowDialog() = True Then
            txtUserdefined.Text = dlg.FileName
            optUserdefined.IsChecked = True
        End If
    End Sub


    Private Function CreateTemplateFolderWithItems() As String
        Dim FileList As New List(Of String)
        ' The folder is fixed, so every edit reuses the same file names and overwrites the
        ' previous session.
        Dim TmpPath = System.IO.Path.Combine(PlugInManager.AppDataPath, "TORRANOR\ExternalEdit")
        If Not System.IO.Directory.Exists(TmpPath) Then
            System.IO.Directory.CreateDirectory(TmpPath)

        End If
        Dim SlnFile = IO.Path.Combine(TmpPath, "Ansichtsbearbeitung.sln")
        Dim SuoFile = IO.Path.Combine(TmpPath, "Ansichtsbearbeitung.suo")
        Dim VbProjFile = IO.Path.Combine(TmpPath, "Ansichtsbearbeitung.vbproj")
        Dim XAMLFile = IO.Path.Combine(TmpPath, "Benutzerelement.xaml")
        Dim CALDll = IO.Path.Combine(TmpPath, "Microsoft.CAL.dll")
        FileList.Add(SlnFile)
        FileList.Add(SuoFile)
        FileList.Add(VbProjFile)
        FileList.Add(XAMLFile)
        FileList.Add(CALDll)
        ' Leftover files from an earlier session are removed. Of these five names, only the XAML
        ' file is written again below.
        For Each FileItem In FileList
            If IO.File.Exists(FileItem) Then
                IO.File.Delete(FileItem)
            End If
        Next
        IO.File.WriteAllText(XAMLFile, m_XAMLContent)
        ' The time is read back from the file system, not from the clock, so that DialogClosing
        ' compares like with like.
        m_FileDate = New IO.FileInfo(XAMLFile).LastWriteTime.ToString("yyyyMMddHHmmss")
        m_XAMLFile = XAMLFile
        Return XAMLFile
    End Function

    Private Sub StartAndWatchProcess(StartParam As String, Arguments As String)
        Try
            ' Disabling the control keeps the user from starting a second edit. WaitForExit blocks
            ' the UI thread until the editor closes.
            Me.IsEnabled = False
            Dim EditProcess As Process = Process.Start(StartParam, Arguments)
            EditProcess.WaitForExit()
            EditProcess.Dispose()

        Catch ex As Exception
            ' Chr(13) & Chr(10) puts the exception message on its own line.
            MsgBox("Fehler beim Starten der Bearbeitung." + Chr(13) + Chr(10) + ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Critical, "Bearbeiten...")
        End Try
        ' This runs after the Try block, so the control is enabled again whether the editor ran or
        ' failed to start.
        Me.IsEnabled = True

    End Sub




#End Region


End Class
