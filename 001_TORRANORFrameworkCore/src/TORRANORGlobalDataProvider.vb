' Collects property data for a document from a list of providers and publishes it through the
' plug-in manager. PublishAll and PublishData by document both run one routine that passes a
' single dictionary through the providers in list order. Each entry in that dictionary is sent to
' the data collector address under the TORRANOR sender. If anything was found, property coloring
' and annotation are then triggered once. Publishing by data list and querying are not supported.
Imports ISH
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports ISH.XMLStructure.XMLDocument.XMLDoc
Imports ISH.PlugInLib
''' <summary>
''' Diese Class kann alle TORRANORDaten sammeln und publizieren
''' </summary>
Public Class TORRANORGlobalDataProvider
    Implements IElementsDataProvider


    ''' <summary>
    ''' Providers run in list order, and each one receives the dictionary built by the ones before
    ''' it.
    ''' </summary>
    Public Property TORRANORDataProviders As New List(Of TORRANORDataProvider)

    Private Const TORRANORAddress As String = "TORRANOR"
    Private Const DataCollectorAddress As String = "GarlaRen.DRARALIODataCollector"
    Private Const PropertyColorAddress As String = "Eigenschaftenfärbung"
    Private Const AnnotateAddress As String = "Beschriften"

    ''' <summary>
    ''' The data source given to the constructor, handed to every provider on each publish.
    ''' </summary>
    Private m_ds As ISHDataSource

    ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            Return "TORRANORGlobalDataProvider"
        End Get
    End Property



    ReadOnly Property ProvidedName As String Implements IElementsDataProvider.ProvidedName
        Get
            Return String.Empty
        End Get
    End Property
    ReadOnly Property ProvidedName2 As String Implements IElementsDataProvider.ProvidedName2
        Get
            Return String.Empty
        End Get
    End Property
    ReadOnly Property ProvidedName3 As String Implements IElementsDataProvider.ProvidedName3
        Get
            Return String.Empty
        End Get
    End Property


    Public Sub New(ds As ISHDataSource)
        m_ds = ds
    End Sub


    Public Function PublishAll(Doc As XMLDoc) As Integer Implements IElementsDataProvider.PublishAll
        PublishDataInternal(Doc)
    End Function
    Public Function PublishData(Doc As XMLDoc) As Integer Implements IElementsDataProvider.PublishData
        PublishDataInternal(Doc)
    End Function


    Private Function PublishDataInternal(doc As XMLDoc) As Integer
        Try
            Dim CompleteDocData = New Dictionary(Of String, Dictionary(Of String, PropertyValue))
            Dim hasData As Boolean = False
            For Each provider In TORRANORDataProviders
                ' The result replaces the shared dictionary, so a provider can add to it or return
                ' a new one.
                CompleteDocData = provider.GetAllData(m_ds, doc, CompleteDocData)
                If CompleteDocData.Count > 0 Then
                    ' All keys collected so far are sent again after each provider. With two
                    ' providers adding A and then B, A is published twice and B once.
                    For Each Key In CompleteDocData.Keys
                        PlugInManager.Instance.PublishInformation(DataCollectorAddress, TORRANORAddress, Key, CompleteDocData(Key))
                    Next
                    hasData = True
                End If
            Next
            ' Coloring and annotation are sent only once, after all providers, and only if at
            ' least one of them left the dictionary non-empty.
            If hasData Then
                ' The key and value are Nothing, so this call only signals the receiver.
                PlugInManager.Instance.PublishInformation(PropertyColorAddress, TORRANORAddress, Nothing, Nothing)
                PlugInManager.Instance.PublishInformation(AnnotateAddress, TORRANORAddress, Nothing, Nothing)
            End If
        Catch ex As Exception
            ' The exception is logged and not rethrown, so later providers are skipped but entries
            ' already published stay published.
            LogHandler.LogError(GetType(TORRANORGlobalDataProvider), "Fehler beim Publizieren der Eigenschaften!", ex)
        End Try

    End Function

    ''' <summary>
    ''' Matches SupportsPublishDataByData returning False.
    ''' </summary>
    Public Function PublishData(data As IList) As Integer Implements IElementsDataProvider.PublishData
        Throw New NotImplementedException("Publish Data by Data is not supported.")
    End Function

    Public Function QueryData(Doc As XMLDoc) As Object Implements IElementsDataProvider.QueryData
        Throw New NotImplementedException("Query Data is not supported.")
    End Function

    ReadOnly Property SupportsPublishDataByData As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property

    ReadOnly Property SupportsPublishDataByDoc As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
        Get
            Return True
        End Get
    End Property

    ReadOnly Property SupportsPulishAll As Boolean Implements IElementsDataProvider.SupportsPulishAll
        Get
            Return True
        End Get
    End Property

    ReadOnly Property SupportsQuery As Boolean Implements IElementsDataProvider.SupportsQuery
        Get
            Return False
        End Get
    End Property
End Class
