' Exports every image in the data source into a folder the user picks, registering the export as
' the CommandSaveImages command. The file type is chosen from each image's extension: JPEG, PNG
' and GIF are encoded, and other types are skipped. A file that already exists at the target path
' is left untouched.
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Windows.Forms

Public Class ManageTorranorImagesViewModel
    Inherits ViewModelBase


    ''' <summary>
    ''' Standard constructor zur Initialisierung
    ''' </summary>
    ''' <param name="container"></param>
    ''' <param name="appSpace"></param>
    ''' <param name="eventaggregator"></param>
    ''' <param name="ds"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As IEventAggregator, ByVal ds As ISHDataSource)

        MyBase.New(eventaggregator, appSpace, container, ds)

        ' Views bind to this key in the base class command table to trigger the export.
        MyBase.CMD.Add("CommandSaveImages", New DelegateCommand(Of Object)(AddressOf OnSaveImages))

    End Sub

    Private Sub OnSaveImages(ByVal param As Object)
        ' Any exception ends the whole export with a message; files already written stay.
        Try
            Dim fbd As New FolderBrowserDialog()
            Dim result As DialogResult = fbd.ShowDialog
            ' Any result other than Cancel, such as OK, starts the export.
            If result <> Windows.Forms.DialogResult.Cancel Then
                Dim Images = DataImages.SelectAllImages(m_ds)
                For Each kvpImage In Images.Values
                    Dim encoder As BitmapEncoder = Nothing
                    ' Matching is case-insensitive, so ".PNG" is treated as ".png"; any other
                    ' extension leaves the encoder as Nothing and the image is skipped.
                    Select Case kvpImage.Extension.ToLower
                        Case ".jpg" : encoder = New JpegBitmapEncoder
                        Case ".png" : encoder = New PngBitmapEncoder
                        Case ".gif" : encoder = New GifBitmapEncoder
                    End Select

                    ' For example, name "Logo" with extension ".png" becomes Logo.png inside the
                    ' chosen folder.
                    Dim filepath As String = System.IO.Path.Combine(fbd.SelectedPath, kvpImage.Name & kvpImage.Extension)
                    ' A new encoder is created for each image, because a WPF BitmapEncoder can be
                    ' saved only once.
                    If encoder IsNot Nothing AndAlso Not File.Exists(filepath) Then
                        encoder.Frames.Add(BitmapFrame.Create(kvpImage.Image))
                        Using fs As FileStream = New FileStream(filepath, FileMode.Create)
                            encoder.Save(fs)
                        End Using

                    End If

                Next
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(ManageTorranorImagesViewModel), "Fehler beim Speichern der Bilder.", ex)
        End Try


    End Sub

End Class
