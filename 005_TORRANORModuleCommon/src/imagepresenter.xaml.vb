' WPF control that shows the one image assigned to this control's region and the selected element,
' and lets the user assign, remove or enlarge it. The assignment key is IMG_XKEY followed by the
' region id, paired with the element's HID. The element comes from view or edit command
' notifications, which are replayed from the command history at construction and on reload. The
' region comes through the Region property. Both paths lead to LoadImage, which sets ViewImage,
' and that setter sizes the control. The command subscription lasts from construction or Loaded
' until Unloaded.
Imports System.ComponentModel.Composition
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ISH.Wpf.Controls


Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity

Imports TORRANOR.Framework.Core


Public Class ImagePresenter

    ' Diverse Membervariable und Zeiger auf Verwaltungsobjekte
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace

    Private m_Image As TORRANORImageAssign

    ''' <summary>
    ''' Die IReviewElement von RegionManager für die Elementreview ...
    ''' </summary>
    Private m_Region As TORRANOR.Framework.Core.RegionAddedEventArgs

    'Für Command Handling
    Private m_Eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator
    Private m_Eventtoken As Microsoft.Practices.Prism.Events.SubscriptionToken

    ''' <summary>
    ''' Das aktuelle Element
    ''' </summary>
    Private m_SelectedElement As Framework.Core.PIDXEntry

    ''' <summary>
    ''' Prefix for assignment keys. The region id is appended, so each region keeps its own image
    ''' per element.
    ''' </summary>
    Private Const IMG_XKEY As String = "IMG_PRESENTER_"

    Public Property ViewImage() As TORRANORImageAssign
        Get
            Return m_Image
        End Get
        Set(ByVal value As TORRANORImageAssign)
            m_Image = value
            ' NaN lets WPF size the control to its content. This is the default for a missing
            ' image and for one without a positive assigned width.
            If m_Image Is Nothing OrElse m_Image.Image Is Nothing Then
                imgView.Source = Nothing
                Width = Double.NaN
                Height = Double.NaN
            Else
                imgView.Source = m_Image.Image.Image
                Width = Double.NaN
                Height = Double.NaN
                If m_Image.AssignedSize.HasValue Then
                    ' Worked example: an AssignedSize of 200 by 150 fixes the control, and a
                    ' FrameworkElement parent, at 200 by 150. A width of 0 leaves both sized to
                    ' content.
                    If m_Image.AssignedSize.Value.Width > 0.0 Then
                        Width = m_Image.AssignedSize.Value.Width
                        Height = m_Image.AssignedSize.Value.Height
                        If Parent IsNot Nothing AndAlso TypeOf (Parent) Is FrameworkElement Then
                            CType(Parent, FrameworkElement).Width = Width
                            CType(Parent, FrameworkElement).Height = Height
                        End If
                    End If
                End If
            End If
            ' Forces a layout pass so the new size takes effect at once.
            UpdateLayout()
        End Set
    End Property
    Public Property Region As Framework.Core.RegionAddedEventArgs
        Get
            Return m_Region
        End Get
        Set(value As Framework.Core.RegionAddedEventArgs)
            m_Region = value
            ' A new region changes the assignment key, so the image is looked up again.
            LoadImage()
        End Set
    End Property


    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace, eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator)
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = ds
        m_AppSpace = appSpace

        'Handler für Ribbon Commands 
        m_Eventaggregator = eventaggregator
        ' The True argument keeps a strong reference to the handler, which is why Unloaded
        ' unsubscribes explicitly.
        m_Eventtoken = eventaggregator.GetEvent(Of Framework.Core.Events.CommandExecutedEvent).Subscribe(New Action(Of Framework.Core.Events.CommandExecutedEventArgs)(AddressOf OnCommandExecuted), True)

        'CommandHistory überprüfen um letzten Pfeiler zu aktivieren
        CheckCommandHistory(m_AppSpace)

    End Sub

    Private Sub CheckCommandHistory(appSpace As ApplicationSpace)
        ' Walks the history in list order and replays the first view or edit entry, so the control
        ' shows an element even if it was created after that command ran. A Nothing parameter ends
        ' the search without loading anything.
        For i = 0 To appSpace.CommandHistory.Count - 1
            If appSpace.CommandHistory(i).Key = "TORRANOR_Object_View" Or _
                appSpace.CommandHistory(i).Key = "TORRANOR_Object_Edit" Then

                'Parameter hist onCommandExecuted übergeben ...
                Dim param As Framework.Core.SingleEntryCommandParameter
                param = CType(appSpace.CommandHistory(i).Value, Framework.Core.SingleEntryCommandParameter)
                If param Is Nothing Then Exit For
                ' The view command is passed even for an edit entry, which works because
                ' OnCommandExecuted treats both names the same.
                OnCommandExecuted(New Framework.Core.Events.CommandExecutedEventArgs(param, appSpace.GetCommand("TORRANOR_Object_View")))
                Exit Sub
            End If
        Next

    End Sub

    Private Sub OnCommandExecuted(e As Framework.Core.Events.CommandExecutedEventArgs)

        'Wenn neues Element angewählt wird, Daten aktualisieren.

        Try

            'Elementenwahl ???
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    'Falls ein Element selektiert wurde, darzustellendes Element übernehmen
                    Dim guid As String = CType(e.Param, Framework.Core.SingleEntryCommandParameter).GUID
                    ' Resolves the GUID to the element whose HID keys the image assignment. Other
                    ' command names are ignored.
                    m_SelectedElement = DataElements.SelectElement(m_ds, guid, "")

                    'sonstige Optionen
                    LoadImage()


            End Select


        Catch ex As Exception
            ' Failures, such as a parameter of another type, are logged, and the current image
            ' stays shown.
            ISH.LogHandler.LogError(GetType(ImagePresenter), "Fehler bei CommandExecuted", ex)

        End Try

    End Sub

    Private Sub LoadImage()
        Try

            Dim bindReg = Framework.Core.DependencyObjectHelper.GetAttachedPropertyValue(Me, Framework.Core.TORRANORRegionManager.RegionConfigProperty)
            Dim manReg = MyBase.GetValue(Framework.Core.TORRANORRegionManager.RegionConfigProperty)

            ' The key needs both the region and the element. If either is missing, or nothing is
            ' assigned, the view is cleared.
            If (Region IsNot Nothing AndAlso m_SelectedElement IsNot Nothing) Then
                Dim assign = Framework.Core.DataImages.SelectImageAssign(m_ds, m_AppSpace, IMG_XKEY & Region.RegionId, CType(m_SelectedElement.HID, String))
                If assign IsNot Nothing Then
                    'bild selektieren und zuweisen
                    assign.Image = DataImages.SelectImage(m_ds, assign.ImageId)
                    ViewImage = assign
                Else
                    ViewImage = Nothing
                End If
            Else
                ViewImage = Nothing
            End If

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(ImagePresenter), "Fehler beim Laden des Bildes.", ex)

        End Try

    End Sub

    Private Sub ImagePresenter_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The token is Nothing only after Unloaded. A reloaded control therefore subscribes again
        ' and catches up on the history it missed.
        If m_Eventtoken Is Nothing Then
            m_Eventtoken = m_Eventaggregator.GetEvent(Of Framework.Core.Events.CommandExecutedEvent).Subscribe(New Action(Of Framework.Core.Events.CommandExecutedEventArgs)(AddressOf OnCommandExecuted), True)
            CheckCommandHistory(m_AppSpace)
        End If
        ' Always reloads, since the region or element may have changed while the control was
        ' unloaded.
        LoadImage()

    End Sub

    Private Sub ImagePresenter_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If m_Eventtoken IsNot Nothing Then
            m_Eventaggregator.GetEvent(Of Framework.Core.Events.CommandExecutedEvent).Unsubscribe(m_Eventtoken)
            m_Eventtoken = Nothing
        End If
    End Sub

    Private Sub mnuAssign_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim ofd As New Forms.OpenFileDialog
            ' Limits the dialog to JPEG, PNG and GIF files.
            ofd.Filter = "Bilddateien|*.jpg;*.png;*.gif"
            If ofd.ShowDialog() = Forms.DialogResult.OK Then
                ' Stores the file and assigns it under the same key LoadImage reads, then reloads
                ' so the new image appears. If no region or element is set, the resulting
                ' exception is shown to the user.
                TORRANOR.Framework.Core.DataImages.InsertAndAssignImage(m_ds, m_AppSpace.InfrastructureContainer, ofd.FileName, IMG_XKEY & m_Region.RegionId, m_SelectedElement.HID.ToString)
                LoadImage()
            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ImagePresenter), "Fehler beim Zuweisen des Bildes.", ex)

        End Try

    End Sub

    Private Sub mnuDelete_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Removes both the assignment and the image, then clears the view directly without
            ' another lookup.
            Framework.Core.DataImages.DeleteImageAssignAndImage(m_ds, m_AppSpace.InfrastructureContainer, IMG_XKEY & m_Region.RegionId, m_SelectedElement.HID.ToString)
            ViewImage = Nothing
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ImagePresenter), "Fehler beim Löschen der Zuweisung des Bildes.", ex)
        End Try

    End Sub

    Private Sub imgView_MouseDown_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' A left double click opens the image in its own modal window. Without an image, no window
        ' is shown.
        If (e.ChangedButton = MouseButton.Left AndAlso e.ClickCount = 2) Then
            Dim ui As New Window
            Dim img As New Image
            If m_Image IsNot Nothing AndAlso m_Image.Image IsNot Nothing Then
                img.Source = m_Image.Image.Image
                ui.Content = img
                ui.ShowDialog()
            End If
        End If
    End Sub
End Class
