Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc

Namespace UI

''' <summary>
''' The site selector of the IT and inventory components. It assigns by ITDoc's site assign type;
''' moving a component also moves its store: out of the real store it stood in, and into the store
''' of the new room when that room is one.
''' </summary>
Public Class ITDocStandortSelector
    Inherits TORRANORStandortSelector

    Public Sub New(Container As IUnityContainer, eventaggregator As IEventAggregator, ds As ISHDataSource, appSpace As ApplicationSpace)
        MyBase.New(Container, eventaggregator, ds, appSpace)
        AssignType = DBLayerITDoc.AssignType
    End Sub

    ''' <summary>
    ''' Moves an IT component to the room and sets its system number (configuration); with
    ''' moveStore its store follows. False when the site assignment was refused.
    ''' </summary>
    Public Function ChangeComponentLocationIT(hid As String, typeUid As Guid, rkvId As String, oldRkvId As String, konfiguration As String, moveStore As Boolean) As Boolean
        If Not ChangedLocation(hid, typeUid, rkvId, oldRkvId) Then Return False
        If moveStore Then MoveToStore(hid, rkvId, DBLayerITDoc.IsComponentInLagerByHID(m_ds, hid))
        DBLayerITDoc.QuadrigaElementSetKonfiguration(m_ds, hid, konfiguration)
        Return True
    End Function

    ''' <summary>
    ''' Moves an inventory element to the room; with moveStore its store follows.
    ''' </summary>
    Public Function ChangeComponentLocationInv(hid As String, typeUid As Guid, rkvId As String, oldRkvId As String, moveStore As Boolean) As Boolean
        If Not ChangedLocation(hid, typeUid, rkvId, oldRkvId) Then Return False
        If moveStore Then MoveToStore(hid, rkvId, DBLayerITDoc.IsInventoryInLagerByHID(m_ds, hid))
        Return True
    End Function

    Private Sub MoveToStore(hid As String, rkvId As String, storeId As String)
        If storeId <> String.Empty AndAlso Not DBLayerITDoc.IsLagerVirtual(m_ds, storeId) Then DBLayerITDoc.UnStoreByHID(m_ds, hid, m_AppSpace)
        If rkvId <> String.Empty AndAlso DBLayerITDoc.IsLager(m_ds, rkvId) Then
            Dim store As DataRow = DBLayerITDoc.SelectLagerByRKVID(m_ds, rkvId)
            DBLayerITDoc.StoreNewComponent(m_ds, hid, store("NAME").ToString(), store("ID"), 0, m_AppSpace)
        End If
    End Sub

End Class

End Namespace
