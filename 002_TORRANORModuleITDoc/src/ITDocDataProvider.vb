' Publishes per-room property values through the plug-in manager for two fixed application spaces.
' PublishAll gathers floor keys, falling back to prefixes of the current graph document's object
' ids, and then loads the assigned elements. For the IT space it publishes a sorted device list
' per assigned id. For the inventory space, and only for one configured customer,
' PublishVELDALIXInvCounts compares counted items against planned items per room and product. The
' data source, application space and customer name are fixed at construction and shared by both
' paths.
Imports TORRANOR.Framework.Core
Imports ISH
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument

Partial Public Class ITDocDataProvider : Implements IElementsDataProvider

    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace
    Private Const TORRANORAddress As String = "TORRANOR_ITDoc"
    Private Const DataCollectorAddress As String = "GarlaRen.DRARALIODataCollector"
    Private Const PropertyColorAddress As String = "Eigenschaftenfärbung"
    ''' <summary>
    ''' Entries are stored lower-cased so that the lookup in PublishAll, which lower-cases each
    ''' table name, matches regardless of case.
    ''' </summary>
    Private TABLENAMES As List(Of String) = New List(Of String) From {"TABLE_OT_IT_KOMPONENTE".ToLower()}
    Private m_CustomerName As String

    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace)
        m_ds = ds
        m_AppSpace = appSpace
        ' Read once with an empty default, so a later change to the setting is not seen by an
        ' existing instance.
        m_CustomerName = ISH.PropertyService.Get(Of String)("RKVView.Costumer", "")
    End Sub

    Public ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            ' Combines the application space name and id, so providers for different spaces get
            ' distinct names.
            Return "TORRANORElements_" & m_AppSpace.Name & "_" & m_AppSpace.Id.ToString()
        End Get
    End Property

    Public ReadOnly Property ProvidedName As String Implements IElementsDataProvider.ProvidedName
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ProvidedName2 As String Implements IElementsDataProvider.ProvidedName2
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ProvidedName3 As String Implements IElementsDataProvider.ProvidedName3
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 only when the element query yields no data set; the other paths return 0,
    ''' including when an exception is caught and logged.
    ''' </summary>
    Public Function PublishAll(Doc As XMLDoc) As Integer Implements IElementsDataProvider.PublishAll
        Try
            ' Any application space other than the IT and inventory ones publishes nothing.
            If m_AppSpace.Id <> FixedGUIDs.IT_AppSpaceUid AndAlso m_AppSpace.Id <> FixedGUIDs.INV_AppSpaceUid Then Return 0
            Dim floorIds As String() = ISH.BLL.Common.ObjectKeyProvider.GetFloorIds_FromROOMs_Arr()

            ' Without floor keys from the key provider, keys are taken from the open graph
            ' document: each object id of at least 14 characters contributes its first 14
            ' characters.
            If (floorIds Is Nothing OrElse floorIds.Length = 0) AndAlso
               XMLDoc.CurrentXMLDoc IsNot Nothing Then

                Dim lst As List(Of String) = New List(Of String)
                For Each go As ISH2DEngine.ISHGraphObjects.ISHGBase In XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                    If go.RKVId <> String.Empty AndAlso go.RKVId.Length >= 14 Then lst.Add(go.RKVId.Substring(0, 14))
                Next
                floorIds = lst.ToArray()
            End If

            ' If neither source produced a key, nothing is queried or published.
            If floorIds IsNot Nothing AndAlso floorIds.Length > 0 Then
                Dim ds As DataSet = DataElements.SelectAssignedElementsData(m_ds, m_AppSpace, floorIds, True)
                If ds Is Nothing Then Return -1
                If m_AppSpace.Id = FixedGUIDs.IT_AppSpaceUid Then
                    Dim dic As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
                    For Each dt As DataTable In ds.Tables
                        ' Only rows from the listed component table are collected; the other
                        ' tables in the data set are ignored.
                        If TABLENAMES.Contains(dt.TableName.ToLower()) Then
                            For Each row As DataRow In dt.Rows
                                Dim rkv_id As String = row("ASSIGNED_RKVID").ToString()
                                If Not dic.ContainsKey(rkv_id) Then dic.Add(rkv_id, New List(Of String))
                                Dim lst As List(Of String) = dic(rkv_id)
                                Dim cm_row As DataRow = DataElements.SelectFullElement(m_ds, m_AppSpace, PIDXEntry.FromRow(row, Nothing))
                                ' Only elements whose full record has state None are listed. An
                                ' assigned id whose elements are all in another state still gets a
                                ' key and publishes an empty string.
                                If cm_row("STATE") = PIDXEntryState.None Then
                                    lst.Add(cm_row("NAME_EXPR").ToString().TrimEnd())
                                End If
                            Next
                        End If
                    Next
                    ' Names are sorted so each id's list is published in a stable order, joined
                    ' with newlines into a single string property.
                    For Each rkv_id As String In dic.Keys
                        dic(rkv_id).Sort()
                        Dim dic2 As Dictionary(Of String, PropertyValue) = New Dictionary(Of String, PropertyValue)
                        dic2.Add("Key", New PropertyValue("Geraete", String.Join(ControlChars.NewLine, dic(rkv_id).ToArray()), "Geräte", "IT-Verwaltung", "", GetType(String).FullName))
                        PlugInManager.Instance.PublishInformation(DataCollectorAddress, TORRANORAddress, rkv_id, dic2)
                    Next
                End If

                If m_AppSpace.Id = FixedGUIDs.INV_AppSpaceUid Then
                    If m_CustomerName = "VELDALIX" Then
                        PublishVELDALIXInvCounts(floorIds)
                    End If
                End If

            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(ITDocDataProvider), "Error while publishing itdoc data.", ex)
        End Try
        Return 0
    End Function

    Private Sub PublishVELDALIXInvCounts(gesIds As String())
        ' Doubles any single quote in each id and wraps each id in quotes to build the IN list.
        ' For example, ids A'B and C become 'A''B','C'.
        Dim ges_ids As String = $"'{String.Join("','", gesIds.Select(Function(id) Replace(id, "'", "''")))}'"
        ' The full join pairs counted (IST) and planned (SOLL) rows on room id and product. A side
        ' missing from one subquery falls back to the other's 0 constant, so Ist or Soll is 0
        ' rather than null. Product names take the first description in alphabetical order.
        Dim query As String = $"
select 
coalesce(mist.rkv_id,msoll.rkv_id) RKV_ID,
coalesce(mist.PRODUKTID,msoll.PRODUKTID) PRODUKTID,
coalesce(mist.Ist,msoll.Ist) Ist,
coalesce(msoll.Soll,mist.Soll) Soll,
coalesce(mist.SRC,msoll.SRC) SRC,
prodnames.Bezeichnung
from
(
	select pasg.ID2 RKV_ID,inv.Anlagennummer PRODUKTID,0 Soll,count(inv.uid) Ist,'IST' as SRC
	from ish_torranor.OT_INVENTAR inv
	inner join ish_torranor.PIDX_ASSIGNS pasg on inv.HID = pasg.ID1 and pasg.XID = 'BA1843A6-66B5-42FA-B232-005B224181C7'
	where left(pasg.id2,14) in ({ges_ids}) and pasg.id2 in (select rkv_id from rkv.QRR_RAUM)
	group by pasg.ID2,inv.Anlagennummer
) as mist
full join
(
	select moeb.ZU_RAUM_ID RKV_ID,moeb.PRODUKTID,count(moeb.item_id) Soll, 0 Ist,'SOLL' as SRC
	from rkv.QRR_MOEBEL_VELDALIX moeb
	where isnull(moeb.ZU_RAUM_ID,'') <> '' and isnull(moeb.PRODUKTID,'') <> '' and left(moeb.ZU_RAUM_ID,14) in ({ges_ids})
	and moeb.PRODUKTID <> '---'
	group by moeb.ZU_RAUM_ID,moeb.PRODUKTID
) msoll on mist.RKV_ID = msoll.RKV_ID and mist.PRODUKTID = msoll.PRODUKTID
left join
(
	select Anlagennummer,Bezeichnung, ROW_NUMBER() over (partition by Anlagennummer order by bezeichnung) rownum
	from ish_torranor.OT_INVENTAR inv
	where isnull(Anlagennummer,'') <> ''  and isnull(Bezeichnung,'') <> ''
) as prodnames on coalesce(mist.PRODUKTID,msoll.PRODUKTID) = prodnames.Anlagennummer and prodnames.rownum=1
"

        Dim dt As DataTable = m_ds.RunQuery(query)

        Dim dicDifferences As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

        ' Rows are grouped by room id in ascending order, so each room in the result is published
        ' exactly once.
        For Each data In (From row As DataRow In dt.Rows Order By row("rkv_id") Group By rkv_id = row("rkv_id").ToString Into prodids = Group)

            ' Sums the absolute differences over all products. For example, counted 3 against
            ' planned 5, plus 2 against 2, gives 2.
            Dim difftotal As Integer = data.prodids.Sum(Function(row) Math.Abs(row("ist") - row("soll")))

            Dim dic As Dictionary(Of String, PropertyValue) = New Dictionary(Of String, PropertyValue)
            ' A room is marked complete ("Ja") only when the total difference is 0.
            Dim pv As PropertyValue = New PropertyValue("INV_ROOM_PRODID_ABW", If(difftotal > 0, "Nein", "Ja"), "Inventar vollständig", "INV-Verwaltung", "", GetType(String).FullName)
            dic.Add(pv.Name, pv)
            If difftotal > 0 Then
                For Each row In data.prodids
                    If row("soll") <> row("ist") Then
                        Dim prodid As String = row("PRODUKTID").ToString()
                        Dim bezeichnung As String = row("Bezeichnung").ToString()
                        ' The label falls back to the bare product id when no description was
                        ' found.
                        Dim prod As String = If(bezeichnung = String.Empty, prodid, $"{bezeichnung} ({prodid})")
                        ' The value is written as planned / counted, for example "5 / 3". The
                        ' property name carries the product id, so each deviating product gets its
                        ' own entry.
                        pv = New PropertyValue("INV_ROOM_PRODID_ABW_" & prodid, row("soll") & " / " & row("ist"), prod, "INV-Verwaltung", "", GetType(String).FullName)

                        dic.Add(pv.Name, pv)
                    End If
                Next
            End If

            ' Complete rooms are published as well, carrying only the completeness flag.
            PlugInManager.Instance.PublishInformation(DataCollectorAddress, TORRANORAddress, data.rkv_id, dic)
        Next

    End Sub

    Public ReadOnly Property SupportsPublishDataByData As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPublishDataByDoc As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAll As Boolean Implements IElementsDataProvider.SupportsPulishAll
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsQuery As Boolean Implements IElementsDataProvider.SupportsQuery
        Get
            Return True
        End Get
    End Property
End Class
