' Backs a combo box that chooses the symbol representation for the application space. The items
' come from DataSec.SelectSymbRepresentations. Setting SelectedRepresentationID writes the ID to
' the application space, stores it as the current user's default, and refreshes symbols and layer
' settings. That selection can be changed by the user, by a RepresentationsChangedEvent, or by the
' session value TORRANOR_SymbolRepresentations. A RepresentationsChangedEvent reloads the list,
' keeps the selection and forces a refresh. The session value carries a dictionary of application
' space ID to representation ID.
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity
Imports System.Windows.Input
Imports Microsoft.Practices.Prism.Commands

Imports Microsoft.Practices.Prism.Events


Public Class RepresentationComboViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Token from the Prism subscription made with keepSubscriberReferenceAlive True, so the event
    ''' aggregator holds a strong reference to this view model.
    ''' </summary>
    Private m_NodesChangedEventToken As SubscriptionToken


    Public Sub New(appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource)
        ' No Unity container is passed to the base class.
        MyBase.New(eventaggregator, appSpace, Nothing, ds)
        '-----------------------------------------
        m_NodesChangedEventToken = eventaggregator.GetEvent(Of Events.RepresentationsChangedEvent).Subscribe(AddressOf OnRepresentationsChanged, True)
        ' The load may set the selection from the stored default, which already runs
        ' RepresentationChanged before the session handler is attached.
        LoadRepresentations()
        AddHandler ISH.SessionService.SessionValueChanged, AddressOf OnSessionValueChanged
    End Sub

    Private Sub OnRepresentationsChanged(e As Events.RepresentationsChangedEventArgs)
        ' The current ID is kept across the reload and set again so the setter raises
        ' PropertyChanged and the combo reselects it in the new item list.
        Dim current As Guid = m_SelectedRepresentationID
        LoadRepresentations()
        Me.SelectedRepresentationID = current

        'Die Disp aktivieren
        RepresentationChanged(True)
    End Sub
    Private Sub LoadRepresentations()
        ItemSource = DataSec.SelectSymbRepresentations(m_ds, m_AppSpace.Id, False).DefaultView
        ' The stored default is consulted only while nothing is selected, so a reload never
        ' overrides a user choice.
        If m_SelectedRepresentationID = Guid.Empty Then
            SelectedRepresentationID = TORRANOR.Framework.Core.DataSettings.SpecialFunctions.GetSymbRepresentation(m_ds, m_AppSpace)
        End If
    End Sub

    Private m_ItemSource As DataView
    Public Property ItemSource As DataView
        Get
            Return m_ItemSource
        End Get
        Set(ByVal value As DataView)
            m_ItemSource = value
            OnPropertyChanged("ItemSource")
        End Set
    End Property

    Private m_SelectedRepresentationID As Guid
    Public Property SelectedRepresentationID As Guid
        Get
            Return m_SelectedRepresentationID
        End Get
        Set(ByVal Value As Guid)
            ' The field is set first because RepresentationChanged reads it.
            m_SelectedRepresentationID = Value
            RepresentationChanged()
            OnPropertyChanged("SelectedRepresentationID")
        End Set
    End Property


    Private Sub RepresentationChanged(Optional force As Boolean = False)
        ' Without force, reselecting the ID the application space already has does nothing: no
        ' database write and no symbol refresh.
        If force OrElse m_AppSpace.RepresentationId <> m_SelectedRepresentationID Then
            m_AppSpace.RepresentationId = m_SelectedRepresentationID
            ' Guid.Empty still clears the application space ID but is not saved as the user's
            ' default.
            If m_SelectedRepresentationID <> Guid.Empty Then
                TORRANOR.Framework.Core.DataSettings.SpecialFunctions.SetSymbRepresentationDefaultUser(m_ds, m_AppSpace.RepresentationId, m_AppSpace.Id, ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            End If
            'Das Symbol aktualisieren um die Key und Disp Einstellungen anzupassen
            Dim handler As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIconHandlerBase = ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIconManager.GetHandler("TORRANOR_GENERIC")
            ' The display refresh needs the "TORRANOR_GENERIC" handler to be a
            ' TorranorScriptIconHandler; otherwise only the ID and the default are updated.
            If handler IsNot Nothing AndAlso TypeOf handler Is TorranorScriptIconHandler Then
                DirectCast(handler, TorranorScriptIconHandler).OnXmlDocChanged(XMLDocument.XMLDoc.CurrentXMLDoc, m_ds, m_AppSpace)
                ' Layer settings are applied only after the handler has rebuilt the symbols, and
                ' the toolbar is refreshed last.
                LayerSettingsManager.ApplyLayerSettings(False)
                LayerSettingsManager.RefreshToolBar()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles a shared SessionService event. Only a Dictionary(Of Guid, Guid) that holds this
    ''' application space's ID and a different representation changes the selection, so an equal
    ''' value triggers no write.
    ''' </summary>
    Private Sub OnSessionValueChanged(sender As Object, e As ISH.SessionValueChangedEventArgs)
        Select Case e.Key
            Case "TORRANOR_SymbolRepresentations"
                If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is Dictionary(Of Guid, Guid) Then
                    Dim dic As Dictionary(Of Guid, Guid) = e.NewValue
                    If dic.ContainsKey(Me.AppSpace.Id) AndAlso m_SelectedRepresentationID <> dic(Me.AppSpace.Id) Then
                        Me.SelectedRepresentationID = dic(Me.AppSpace.Id)
                    End If
                End If
        End Select
    End Sub


End Class
