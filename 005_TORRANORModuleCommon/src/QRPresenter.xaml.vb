' Shows a QR code for the currently selected element. The QR text is the element's HID and Name,
' each followed by CRLF. It listens on the event aggregator for object view and edit commands. It
' also replays the first such entry in the command history, so an element chosen before the
' control existed is still shown. LoadImage draws the code only once both a Region and a selected
' element are set; otherwise it clears the image. The subscription is released on Unloaded and
' restored on Loaded.
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports ISH.Wpf.Common
Imports Microsoft.Practices.Prism.Events
Imports System.Windows.Controls

Partial Public Class QRPresenter
    Inherits UserControl

    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace
    Private m_Image As Drawing.Image
    Private m_Region As TORRANOR.Framework.Core.RegionAddedEventArgs
    Private m_Eventaggregator As IEventAggregator
    Private m_Eventtoken As Microsoft.Practices.Prism.Events.SubscriptionToken
    Private m_SelectedElement As PIDXEntry
#Region "Properties"
    ''' <summary>
    ''' Null resets Width and Height to NaN (auto size). Otherwise the image is converted for
    ''' imgView, and the current Width and Height are copied onto a FrameworkElement parent before
    ''' the layout pass.
    ''' </summary>
    Public Property ViewImage() As Drawing.Image
        Get
            Return m_Image
        End Get
        Set(ByVal value As Drawing.Image)
            m_Image = value
            If m_Image Is Nothing Then
                imgView.Source = Nothing
                Me.Width = Double.NaN
                Me.Height = Double.NaN
            Else
                imgView.Source = Framework.Core.DataImages.ImageFromImage(m_Image)
                If Not Me.Parent Is Nothing Then
                    If TypeOf Me.Parent Is FrameworkElement Then
                        CType(Me.Parent, FrameworkElement).Width = Me.Width
                        CType(Me.Parent, FrameworkElement).Height = Me.Height
                    End If
                End If
            End If
            UpdateLayout()
        End Set
    End Property
    ''' <summary>
    ''' Setting the region triggers a redraw, because LoadImage needs a region before it shows
    ''' anything.
    ''' </summary>
    Public Property Region As TORRANOR.Framework.Core.RegionAddedEventArgs
        Set(value As TORRANOR.Framework.Core.RegionAddedEventArgs)
            m_Region = value
            LoadImage()
        End Set
        Get
            Return m_Region
        End Get
    End Property
#End Region
#Region "Initialisierung"
    Public Sub New(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As IEventAggregator)
        InitializeComponent()
        m_ds = ds
        m_AppSpace = appSpace
        m_Eventaggregator = eventaggregator
        ' The second argument keeps a strong reference to the handler, so the subscription lasts
        ' until Unloaded removes it.
        m_Eventtoken = eventaggregator.GetEvent(Of Framework.Core.Events.CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, True)

        '***************************************************************************************************
        ' es wird geprüft, was in der CommandHistory steht. Steht da z.B. TORRANOR_Object_Edit drin, dann muss der Präsenter die Daten entsprechend haben
        CheckCommandHistory(m_AppSpace)
        '***************************************************************************************************

    End Sub
#End Region

    '***************************************************************************************************
    ' es wird geprüft, was in der CommandHistory steht. Steht da z.B. TORRANOR_Object_Edit drin, dann muss der Präsenter die Daten entsprechend haben
    Private Sub CheckCommandHistory(appSpace As ApplicationSpace)
        Dim spc As ApplicationSpace = appSpace

        ' Scans from index 0 and stops at the first view or edit entry, so only that one is
        ' replayed. Edit entries are replayed under the view command, which OnCommandExecuted
        ' handles the same way. A Nothing parameter stops the scan without replaying.
        For i = 0 To spc.CommandHistory.Count - 1
            ' nur View und Edit nehmen
            If (spc.CommandHistory(i).Key = "TORRANOR_Object_View" Or spc.CommandHistory(i).Key = "TORRANOR_Object_Edit") Then
                ' CommandParameter holen
                Dim SepCMDParam As SingleEntryCommandParameter = DirectCast(spc.CommandHistory(i).Value, SingleEntryCommandParameter)
                If SepCMDParam Is Nothing Then Exit For
                ' Eventhandler auslösen
                OnCommandExecuted(New TORRANOR.Framework.Core.Events.CommandExecutedEventArgs(SepCMDParam, spc.GetCommand("TORRANOR_Object_View")))
                Exit For
            End If
        Next
    End Sub

#Region "Updaten des Elementes"

    ''' <summary>
    ''' Failures are logged rather than thrown, so an unresolvable GUID or a wrong parameter type
    ''' does not reach the publisher.
    ''' </summary>
    Private Sub OnCommandExecuted(ByVal e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        Try
            Dim cn As String = e.Command.Name
            Select Case cn
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    Dim id = CType(e.Param, SingleEntryCommandParameter).GUID
                    m_SelectedElement = DataElements.SelectElement(m_ds, id, "")
                    LoadImage()
            End Select
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(ImagePresenter), "Fehler bei CommandExecuted", ex)
        End Try
    End Sub

    Private Sub LoadImage()
        Try
            If Not m_Region Is Nothing AndAlso Not m_SelectedElement Is Nothing Then
                ' The QR payload is two CRLF-terminated lines, the HID first and then the Name.
                Dim d As String = m_SelectedElement.HID.ToString & vbCrLf
                d = d & m_SelectedElement.Name & vbCrLf

                ViewImage = ISH.QRCode.QRCode.GetQRCode(d, 130, ISH.QRCode.QRCode.BorderSize.Two)

            Else
                ViewImage = Nothing
            End If
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(QRPresenter), "Fehler bei LoadImage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' After an Unloaded, the token is Nothing, so a reload subscribes again and replays the
    ''' history before redrawing.
    ''' </summary>
    Private Sub ImagePresenter_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If m_Eventtoken Is Nothing Then
            m_Eventtoken = m_Eventaggregator.GetEvent(Of Framework.Core.Events.CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, True)
            CheckCommandHistory(m_AppSpace)
        End If
        LoadImage()
    End Sub

    ''' <summary>
    ''' Clearing the token marks the control as unsubscribed for the next Loaded.
    ''' </summary>
    Private Sub QRPresenter_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If m_Eventtoken IsNot Nothing Then
            m_Eventaggregator.GetEvent(Of Framework.Core.Events.CommandExecutedEvent).Unsubscribe(m_Eventtoken)
            m_Eventtoken = Nothing
        End If
    End Sub

#End Region


End Class
