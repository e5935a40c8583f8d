' Loads preview images for the selected element in the background and shows them as a carousel.
' OnCommandExecuted reacts to the object view and edit commands: it aborts any running loader,
' clears Images and starts a new ImageLoader for the element's HID. ImageLoader fetches the list
' of preview documents and then decodes each document off the UI thread into a frozen BitmapImage.
' It reports each image through a Progress callback that appends it to Images. Images is
' registered for collection synchronization with a lock object, and SelectedImage falls back to
' the first image.
Imports TORRANOR.Framework.Core
Imports System.Windows
Imports System.Windows.Data
Imports System.Collections.ObjectModel
Imports ISH.XMLStructure
Imports System.Windows.Media
Imports ISH.BLL.Documents
Imports ISH.Wpf.Common
Imports System.IO
Imports System.Threading.Tasks
Imports System.Drawing
Imports System.Windows.Media.Imaging

Public Class PictureCarouselViewModel
    Inherits ViewModelBase

    Private m_Images As ObservableCollection(Of ImageSource)
    ''' <summary>
    ''' A one-element array that serves only as the lock object passed to
    ''' EnableCollectionSynchronization.
    ''' </summary>
    Private m_ImagesLock() As Object
    Private m_SelectedImage As ImageSource
    Private m_ImageLoader As ImageLoader

    Public ReadOnly Property Images As ObservableCollection(Of ImageSource)
        Get
            Return m_Images
        End Get
    End Property

    ''' <summary>
    ''' The getter adopts Images(0) when nothing is selected, so setting Nothing while images exist
    ''' brings back the first one on the next read.
    ''' </summary>
    Public Property SelectedImage As ImageSource
        Get
            If m_SelectedImage Is Nothing Then
                If (m_Images?.Count > 0) Then
                    m_SelectedImage = m_Images(0)
                End If
            End If
            Return m_SelectedImage
        End Get
        Set(value As ImageSource)
            m_SelectedImage = value
            OnPropertyChanged("SelectedImage")
        End Set
    End Property

    ''' <summary>
    ''' Each loader serves one HID. It can be stopped with Abort, which is checked only after each
    ''' awaited step, so a step already running finishes first.
    ''' </summary>
    Public Class ImageLoader
        Private m_ds As ISHDataSource
        Private m_AppSpace As ApplicationSpace
        Private m_Hid As String
        Private m_Progress As IProgress(Of ImageSource)
        Private m_Completed As Action
        Private m_LoadImagesRunning As Boolean = False
        Private m_Abort As Boolean = False

        Public Sub New(ds As ISHDataSource, hid As String, appSpace As ApplicationSpace, progress As IProgress(Of BitmapImage), completed As Action)
            m_ds = ds
            m_AppSpace = appSpace
            m_Hid = hid
            m_Progress = progress
            m_Completed = completed
        End Sub

        ''' <summary>
        ''' Uses a 500 by 500 target size for every preview.
        ''' </summary>
        Private Function LoadImage(docId As Integer) As ImageSource
            Dim doc = DocumentHelper.LoadDocument(docId, m_ds)
            Using stream = DocumentHelper.OpenDocumentAsStream(doc.Id, m_ds, True)
                Return StreamToImageSource(stream, doc, New System.Drawing.Size(500, 500))
            End Using
        End Function

        ''' <summary>
        ''' A null stream gives Nothing; otherwise the stream is decoded with System.Drawing,
        ''' reoriented, resized and re-encoded as BMP for WPF.
        ''' </summary>
        Public Function StreamToImageSource(ByVal stream As Stream, doc As ISH.BLL.Documents.Document, size As System.Drawing.Size) As ImageSource
            Dim ret As ImageSource

            If stream IsNot Nothing Then
                Dim imagestream As New System.IO.MemoryStream

                Using img As System.Drawing.Image = System.Drawing.Image.FromStream(stream, False, False)
                    ' When the image has property item 274, its first value byte selects a
                    ' RotateFlip. Values 1 and anything outside 2–8 leave the image as it is; for
                    ' example, 6 rotates by 90 degrees.
                    If Array.IndexOf(img.PropertyIdList, 274) > -1 Then
                        Dim orienta As Integer = img.GetPropertyItem(274).Value(0)

                        Select Case orienta
                            Case 1
                                ' No rotation required.
                            Case 2
                                img.RotateFlip(RotateFlipType.RotateNoneFlipX)
                            Case 3
                                img.RotateFlip(RotateFlipType.Rotate180FlipNone)
                            Case 4
                                img.RotateFlip(RotateFlipType.Rotate180FlipX)
                            Case 5
                                img.RotateFlip(RotateFlipType.Rotate90FlipX)
                            Case 6
                                img.RotateFlip(RotateFlipType.Rotate90FlipNone)
                            Case 7
                                img.RotateFlip(RotateFlipType.Rotate270FlipX)
                            Case 8
                                img.RotateFlip(RotateFlipType.Rotate270FlipNone)
                        End Select
                    End If

                    Using img2 As Bitmap = ResizeImage(img, size, True)
                        ' The BMP is written into memory so that the resized bitmap and the source
                        ' image can be disposed before WPF reads the data.
                        img2.Save(imagestream, System.Drawing.Imaging.ImageFormat.Bmp)
                        imagestream.Position = 0
                    End Using
                End Using

                Dim merker As New BitmapImage
                ' Attaches the source document to the image under TagProperty, next to the pixel
                ' data.
                merker.SetCurrentValue(FrameworkElement.TagProperty, doc)
                merker.BeginInit()
                merker.CreateOptions = BitmapCreateOptions.PreservePixelFormat Or BitmapCreateOptions.IgnoreColorProfile
                ' OnLoad reads the whole stream during EndInit, which is why imagestream can be
                ' disposed right after.
                merker.CacheOption = BitmapCacheOption.OnLoad
                merker.StreamSource = imagestream
                merker.EndInit()
                ' Freezing makes the image usable from threads other than the worker thread that
                ' created it in Task.Run.
                merker.Freeze()
                imagestream.Dispose()
                ret = merker

            Else
                ret = Nothing
            End If

            Return ret
        End Function

        Public Sub Abort()
            m_Abort = True
        End Sub

        ''' <summary>
        ''' Fire-and-forget entry point; the completion callback runs after LoadImages returns,
        ''' including after an abort or a logged error.
        ''' </summary>
        Public Async Sub StartLoadingAsync()
            Await LoadImages()
            If (m_Completed IsNot Nothing) Then
                m_Completed.Invoke()
            End If
        End Sub

        Private Async Function LoadImages() As Task
            Try
                ' Guards against a second concurrent run on the same loader instance.
                If Not m_LoadImagesRunning Then
                    m_LoadImagesRunning = True
                    ' The preview document list is fetched on a worker thread; each row of the
                    ' returned dictionary must carry an integer "id" column.
                    Dim dic = Await Task.Run(Function() TORRANOR.Framework.Core.DataDocuments.SelectPreviewImages(m_ds, m_AppSpace, m_Hid))
                    If m_Abort Then
                        Return
                    End If
                    For Each row In dic.Values
                        ' Each document is decoded on a worker thread, and the abort flag is
                        ' rechecked before the result is reported.
                        Dim image = Await Task.Run(Function() LoadImage(CType(row("id"), Integer)))
                        If m_Abort Then
                            Exit For
                        End If

                        m_Progress.Report(image)
                    Next
                End If
            Catch ex As Exception
                ISH.LogHandler.ShowError(GetType(PictureCarouselViewModel), "Fehler beim laden der Vorschaubilder.", ex)
            End Try
            m_LoadImagesRunning = False
        End Function
    End Class

    Public Sub New(ByVal container As Unity.IUnityContainer, appSpace As ApplicationSpace, ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
    End Sub

    Protected Overrides Sub OnCommandExecuted(ByVal e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        Dim c = e.Command.Name
        Select Case c
            Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                ' The collection and its lock are created once on first use and reused for later
                ' commands.
                If (m_Images Is Nothing) Then
                    m_Images = New ObservableCollection(Of ImageSource)
                    ReDim m_ImagesLock(0)
                    BindingOperations.EnableCollectionSynchronization(m_Images, m_ImagesLock)
                End If
                ' Stops the previous loader from reporting more images into the cleared
                ' collection.
                If (m_ImageLoader IsNot Nothing) Then
                    m_ImageLoader.Abort()
                End If
                m_Images.Clear()
                SelectedImage = Nothing
                If m_SelectedElement IsNot Nothing Then
                    Dim hid = m_SelectedElement.HID
                    ' For a PIDXViewEntry, images are loaded for its OriginalHID instead of its
                    ' HID.
                    If TypeOf (m_SelectedElement) Is PIDXViewEntry Then
                        hid = DirectCast(m_SelectedElement, PIDXViewEntry).OriginalHID
                    End If
                    If Not String.IsNullOrEmpty(hid) Then
                        ' Progress(Of T) runs the callback on the synchronization context captured
                        ' here. After Add, the SelectedImage getter already returns the first
                        ' image, so the first image becomes selected without a notification. The
                        ' completion callback then raises SelectedImage so the view picks it up.
                        m_ImageLoader = New ImageLoader(m_ds, hid, m_AppSpace, New Progress(Of ImageSource)(
                                                        Sub(image)
                                                            m_Images.Add(image)
                                                            If (SelectedImage Is Nothing) Then
                                                                SelectedImage = image
                                                            End If
                                                        End Sub), Sub() OnPropertyChanged("SelectedImage"))
                        m_ImageLoader.StartLoadingAsync()
                    End If
                End If
            ' These template commands are matched but take no action.
            Case "TORRANOR_ShowTemplates"

            Case "TORRANOR_EditTemplates"

        End Select
    End Sub

    Public Sub OpenDocument(ByVal doc As ISH.BLL.Documents.Document)
        ISH.BLL.Documents.DocumentHelper.OpenDocument(doc.Id, m_ds)
    End Sub

End Class
