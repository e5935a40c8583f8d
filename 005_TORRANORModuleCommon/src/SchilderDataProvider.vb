' Collects, for a plan document, the non-empty BESTANDNEHMER values of signs linked to icons whose
' attached graph node has the theme HINWEISPFEILER, and publishes them to a plug-in data
' collector. PublishAll does the work: it filters the icons, groups them by icon key, reads each
' icon's sign rows through DBLayerSchilder, then sorts, de-duplicates and publishes one property
' set per key. The data source and application space come from the constructor and are read later
' by PublishAll and Name. The Supports flags report that only PublishAll is available, and the
' other publish and query members throw.
Imports System.Collections.Generic
Imports System.Linq
Imports TORRANOR.Framework.Core
Imports ISH
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.XMLStructure

Public Class SchilderDataProvider
    Implements IElementsDataProvider

    'Data source
    Private m_ds  As ISHDataSource
    Private m_AppSpace As ApplicationSpace
    Private Const TORRANORAddress As String = "TORRANOR_Schilder"
    Private Const DataCollectorAddress As String = "GarlaRen.DRARALIODataCollector"
    Private Const PropertyColorAddress As String = "Eigenschaftenfärbung"

    ''' <summary>
    ''' Constructor of the SchilderDataProvider.
    ''' </summary>
    ''' <param name="ds">ISH Data source</param>
    Public Sub New(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace)
        m_ds = ds
        m_AppSpace = appSpace
    End Sub


#Region "IElementsDataProvider implementation"


    ''' <summary>
    ''' Identifier of the data provider
    ''' </summary>
    Public ReadOnly Property Name() As String Implements XMLStructure.IElementsDataProvider.Name
        Get
            ' Each application space gets its own provider identifier: an application space named
            ' "A" with id 5 gives "TORRANORElements_A_5".
            Return "TORRANORElements_" & m_AppSpace.Name & "_" & m_AppSpace.Id.ToString
        End Get
    End Property

    ''' <summary>
    ''' The name of the data, provided by the data provider.
    ''' </summary>
    Public ReadOnly Property ProvidedName() As String Implements XMLStructure.IElementsDataProvider.ProvidedName
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ProvidedName2() As String Implements XMLStructure.IElementsDataProvider.ProvidedName2
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ProvidedName3() As String Implements XMLStructure.IElementsDataProvider.ProvidedName3
        Get
            Return String.Empty
        End Get
    End Property

    Public Function PublishAll(ByVal Doc As XMLStructure.XMLDocument.XMLDoc) As Integer Implements XMLStructure.IElementsDataProvider.PublishAll
        Try
            ' AndAlso short-circuits, so CType runs only after TypeOf has confirmed a graph node.
            ' Icons with an empty HID are dropped before any database query.
            Dim icons = From Base As ISHGBase In Doc.GraphDoc.GraphObjects Where TypeOf Base Is ISHGIcon AndAlso _
                            Not Base.AttachedObjects Is Nothing AndAlso TypeOf Base.AttachedObjects Is ISHGraphNode AndAlso _
                            CType(Base.AttachedObjects, ISHGraphNode).ThemeStr = "HINWEISPFEILER" AndAlso Base.HID <> String.Empty Select Base

            ' Several icons can share a key, and their values collect in one list, so each key is
            ' published only once.
            Dim schilder As New Dictionary(Of String, List(Of String))

            For Each icon In icons
                Dim key As Object = icon.GetKey()
                If Not schilder.ContainsKey(key) Then
                    schilder.Add(key, New List(Of String))
                End If

                Dim schildDatenListe As List(Of String) = schilder.Item(key)

                ' Rows are fetched by the icon's own HID, one query per icon. Rows with an empty
                ' BESTANDNEHMER are skipped below.
                Dim schildDaten As DataTable = DBLayerSchilder.SelectSchilder(m_ds, icon.HID, False)
                For Each dr As DataRow In schildDaten.Rows
                    If dr.Item("BESTANDNEHMER").ToString() <> String.Empty Then
                        schildDatenListe.Add(dr.Item("BESTANDNEHMER").ToString())
                    End If
                Next

            Next

            For Each key In schilder.Keys
                schilder(key).Sort()
                Dim props As New Dictionary(Of String, PropertyValue)
                ' Values are sorted, then made distinct, then joined with line breaks. For
                ' example, "B", "A", "B" are published as "A" and "B" on two lines. A key with no
                ' values still publishes an empty string.
                props.Add("Key", New PropertyValue("Geraete", Join(schilder(key).Distinct().ToArray(), vbNewLine), "Bestandsnehmer", "Hinweispfeiler", "", GetType(String).FullName))
                ' Each key's values are published from TORRANOR_Schilder to the data collector
                ' under the icon key.
                PlugInManager.Instance.PublishInformation(DataCollectorAddress, TORRANORAddress, key, props)
            Next
        Catch ex As Exception
            ' Any exception is logged and swallowed, and keys published before the failure stay
            ' published. With no Return statement, the function yields 0 in every case.
            LogHandler.LogError(GetType(SchilderDataProvider), ex.ToString, ex)
        End Try

    End Function

    Public Function PublishData(ByVal Doc As XMLStructure.XMLDocument.XMLDoc) As Integer Implements XMLStructure.IElementsDataProvider.PublishData
        Throw New NotImplementedException
    End Function

    Public Function PublishData(ByVal data As System.Collections.IList) As Integer Implements XMLStructure.IElementsDataProvider.PublishData
        Throw New NotImplementedException
    End Function

    Public Function QueryData(ByVal Doc As XMLStructure.XMLDocument.XMLDoc) As Object Implements XMLStructure.IElementsDataProvider.QueryData
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Together with the following flags, this tells callers that only PublishAll may be called,
    ''' since the other publish and query members throw.
    ''' </summary>
    Public ReadOnly Property SupportsPublishDataByData() As Boolean Implements XMLStructure.IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPublishDataByDoc() As Boolean Implements XMLStructure.IElementsDataProvider.SupportsPublishDataByDoc
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAll() As Boolean Implements XMLStructure.IElementsDataProvider.SupportsPulishAll
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsQuery() As Boolean Implements XMLStructure.IElementsDataProvider.SupportsQuery
        Get
            Return False
        End Get
    End Property
#End Region

End Class
