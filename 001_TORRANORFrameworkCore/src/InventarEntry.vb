' Maps an inventory item onto two database rows that share one UID: a general row in
' ish_torranor.pidx and a detail row in ish_torranor.ot_inventar. Load reads both through an inner
' join and builds the object. WriteToDB writes the pidx part through the wrapped PIDXEntry and
' then the detail columns, using the same insert or update mode for both. Name, Comment,
' Description, Amount, HID and UID are stored only in that wrapped PIDXEntry; every other property
' is a plain field of this class. AssignToRoom keeps one link row in ish_torranor.pidx_assigns
' that ties the item's HID to a room.
Imports System.Data.Common
Imports ISH.BLL
Imports ISH.XMLStructure

Public Class InventarEntry

    ''' <summary>
    ''' Marks the rows in pidx_assigns that link an item's HID to a room. AssignToRoom and
    ''' GetAssignedRoom must use the same value, or the lookup would miss existing links and a
    ''' second insert would follow.
    ''' </summary>
    Const HID_TO_ROOM_XID = "BA1843A6-66B5-42FA-B232-005B224181C7"


    ''' <summary>
    ''' The Guid is kept in the PIDXEntry as a string, and the UID property parses it back. The
    ''' reference template is set on the entry after it is built.
    ''' </summary>
    Sub New(UID As Guid, HID As HID, TypeUID As Guid, reftemplate As Guid, name As String)
        Me.PIDXEntry = New PIDXEntry(UID.ToString, HID, 1, TypeUID, name, "",,, 1) With {.REF_TEMPLATE_UID = reftemplate}
    End Sub


    ''' <summary>
    ''' Lädt einen Inventargegenstand aus der Datenbank
    ''' </summary>
    Public Shared Function Load(ds As ISHDataSource, uid As Guid) As InventarEntry
        Dim sQuery As String
        Dim dt As DataTable

        ' The inner join returns nothing when either row is missing, so an item whose detail row
        ' was never written counts as not found.
        sQuery = "select pidx.hid, pidx.type_UID, pidx.ref_template_uid, pidx.name, pidx.comment, pidx.description, inv.* from ish_torranor.pidx pidx " &
                 "inner join ish_torranor.ot_inventar inv on inv.uid = pidx.uid where pidx.uid = @uid"

        dt = ds.RunQuery(sQuery, {ds.GetNewParameter("uid", uid)})
        ' Only the first row is used, and zero rows throws.
        If dt.Rows.Count < 1 Then
            Throw New Exception(String.Format("Zur angegebenen UID '{0}' konnte kein Inventargegenstand gefunden werden.", uid))
        End If

        Dim dr As DataRow = dt.Rows(0)

        Dim entryHid As HID = New HID(dr("HID").ToString)
        ' Each DBNull becomes Nothing in an Object local. When it is assigned to a value-type
        ' property, Nothing turns into that type's default. A null Type_UID becomes Guid.Empty,
        ' and a null Laenge loads as 0.
        Dim typeUID = If(IsDBNull(dr("Type_UID")), Nothing, dr("Type_UID"))
        Dim reftemplate = If(IsDBNull(dr("Ref_Template_UID")), Nothing, dr("Ref_Template_UID"))
        Dim name = If(IsDBNull(dr("name")), Nothing, dr("name"))
        Dim comment = If(IsDBNull(dr("comment")), Nothing, dr("comment"))
        Dim description = If(IsDBNull(dr("description")), Nothing, dr("description"))
        Dim laenge = If(IsDBNull(dr("laenge")), Nothing, dr("laenge"))
        Dim breite = If(IsDBNull(dr("breite")), Nothing, dr("breite"))
        Dim hoehe = If(IsDBNull(dr("hoehe")), Nothing, dr("hoehe"))
        Dim durchmesser = If(IsDBNull(dr("durchmesser")), Nothing, dr("durchmesser"))

        Dim model = If(IsDBNull(dr("model")), Nothing, dr("model"))
        Dim typ = If(IsDBNull(dr("typ")), Nothing, dr("typ"))
        Dim anlagennummer = If(IsDBNull(dr("Anlagennummer")), Nothing, dr("Anlagennummer"))
        Dim anlagenklasse = If(IsDBNull(dr("Anlagenklasse")), Nothing, dr("Anlagenklasse"))
        Dim anlagenklassefine = If(IsDBNull(dr("Anlagenklasse_Unter")), Nothing, dr("Anlagenklasse_Unter"))

        ' Casting to Integer? keeps a null column as "no value" instead of 0. WriteToDB then
        ' writes it back as DBNull.
        Dim herstellerId = CType(If(IsDBNull(dr("HerstellerId")), Nothing, dr("HerstellerId")), Integer?)
        Dim lieferantId = CType(If(IsDBNull(dr("LieferantId")), Nothing, dr("LieferantId")), Integer?)

        Dim bezeichnung = If(IsDBNull(dr("Bezeichnung")), Nothing, dr("Bezeichnung"))
        Dim inventarnummer = If(IsDBNull(dr("Inventarnummer")), Nothing, dr("Inventarnummer"))
        Dim kostenstelle = If(IsDBNull(dr("Kostenstelle")), Nothing, dr("Kostenstelle"))
        Dim anforderungsnummer = If(IsDBNull(dr("Anforderungsnummer")), Nothing, dr("Anforderungsnummer"))
        Dim nummer = If(IsDBNull(dr("Nummer")), Nothing, dr("Nummer"))
        Dim anschaffKosten = If(IsDBNull(dr("AnschaffKosten")), Nothing, dr("AnschaffKosten"))
        Dim anschaffDatum = If(IsDBNull(dr("AnschaffDatum")), Nothing, dr("AnschaffDatum"))
        ' A null LagerID becomes Guid.Empty, which WriteToDB treats as "no store assigned".
        Dim lagerId = If(IsDBNull(dr("LagerID")), Nothing, dr("LagerID"))
        Dim lagerName = If(IsDBNull(dr("LagerName")), Nothing, dr("LagerName"))
        Dim banfb = If(IsDBNull(dr("BANFB")), Nothing, dr("BANFB"))
        Dim banfe = If(IsDBNull(dr("BANFE")), Nothing, dr("BANFE"))
        Dim abteilung = If(IsDBNull(dr("Abteilung")), Nothing, dr("Abteilung"))
        Dim ticketnummer = If(IsDBNull(dr("Ticketnummer")), Nothing, dr("Ticketnummer"))
        Dim mac = If(IsDBNull(dr("MAC")), Nothing, dr("MAC"))

        ' Load fills every property that WriteToDB writes, so a save after a load keeps the
        ' stored values.
        Return New InventarEntry(uid, entryHid, typeUID, reftemplate, name) With {.Comment = comment, .Description = description,
                                                                             .Bezeichnung = bezeichnung, .Inventarnummer = inventarnummer, .Kostenstelle = kostenstelle,
                                                                             .Anforderungsnummer = anforderungsnummer, .Nummer = nummer,
                                                                             .AnschaffKosten = anschaffKosten, .AnschaffDatum = anschaffDatum,
                                                                             .LagerID = lagerId, .LagerName = lagerName, .BANFB = banfb, .BANFE = banfe,
                                                                             .Abteilung = abteilung, .Ticketnummer = ticketnummer, .MAC = mac,
                                                                             .Laenge = laenge, .Breite = breite, .Hoehe = hoehe, .Durchmesser = durchmesser,
                                                                             .Model = model, .Typ = typ, .Anlagennummer = anlagennummer,
                                                                             .Anlagenklasse = anlagenklasse, .Anlagenklasse_Unter = anlagenklassefine,
                                                                             .HerstellerId = herstellerId, .LieferantId = lieferantId}
    End Function


    Property Abteilung As String

    ''' <summary>
    ''' Equivalent zur Amount-Property des PIDXEntry Objektes
    ''' </summary>
    Public Property Amount As Integer
        Get
            ' Reads and writes go straight to the wrapped entry, so there is no separate copy that
            ' could drift.
            Return Me.PIDXEntry.Amount
        End Get
        Set(value As Integer)
            Me.PIDXEntry.Amount = value
        End Set
    End Property

    Public Property Anforderungsnummer As String
    Public Property Anlagennummer As String
    Public Property AnschaffDatum As Date?
    ''' <summary>
    ''' A non-nullable Double. A database null loads as 0 and is saved back as 0, not as null, and
    ''' so are Breite, Hoehe, Laenge and Durchmesser.
    ''' </summary>
    Public Property AnschaffKosten As Double
    Public Property BANFB As String
    Public Property BANFE As String
    Public Property Bezeichnung As String
    Public Property Breite As Double

    ''' <summary>
    ''' Equivalent zur Comment-Property des PIDXEntry Objektes
    ''' </summary>
    Public Property Comment As String
        Get
            Return Me.PIDXEntry.Comment
        End Get
        Set(value As String)
            Me.PIDXEntry.Comment = value
        End Set
    End Property


    ''' <summary>
    ''' Equivalent zur Description-Property des PIDXEntry Objektes
    ''' </summary>
    Public Property Description As String
        Get
            Return Me.PIDXEntry.Desc
        End Get
        Set(value As String)
            Me.PIDXEntry.Desc = value
        End Set
    End Property

    Public Property Durchmesser As Double

    ''' <summary>
    ''' Equivalent zur HID-Property des PIDXEntry Objektes
    ''' </summary>
    Public ReadOnly Property HID As String
        Get
            ' Returns the entry's HID as a String. AssignToRoom and GetAssignedRoom use it as the
            ' id1 key.
            Return Me.PIDXEntry.HID
        End Get
    End Property

    Public Property Hoehe As Double
    Public Property Inventarnummer As String
    Public Property Kostenstelle As String
    Public Property Laenge As Double
    ''' <summary>
    ''' Guid.Empty is the "no store" marker checked in WriteToDB.
    ''' </summary>
    Public Property LagerID As Guid = Guid.Empty
    Public Property LagerName As String
    Public Property MAC As String
    Public Property Model As String
    Public Property Anlagenklasse As String
    Public Property Anlagenklasse_Unter As String
    Public Property HerstellerId As Integer?
    Public Property LieferantId As Integer?

    ''' <summary>
    ''' Equivalent zur Name-Property des PIDXEntry Objektes
    ''' </summary>
    Public Property Name As String
        Get
            Return Me.PIDXEntry.Name
        End Get
        Set(value As String)
            Me.PIDXEntry.Name = value
        End Set
    End Property

    Public Property Nummer As String
    Public Property Ticketnummer As String
    Public Property Typ As String

    ''' <summary>
    ''' Equivalent zur UID-Property des PIDXEntry Objektes
    ''' </summary>
    Public ReadOnly Property UID As Guid
        Get
            ' Parses the string that the constructor stored with UID.ToString, so the value
            ' survives unchanged.
            Return New Guid(Me.PIDXEntry.GUID)
        End Get
    End Property

    Public Sub AssignToRoom(ds As ISHDataSource, rkvid As String)

        ' This lookup decides between insert and update, so at most one room link is created per
        ' HID. The first call inserts id2 = rkvid, and later calls change id2 on that row.
        Dim assignedRoom As Object = GetAssignedRoom(ds)

        Dim mgr As InsertUpateManager = New InsertUpateManager(ds, "ish_torranor.pidx_assigns")
        Dim irmode = InsertUpateManager.Mode.Insert
        ' Any value other than Nothing from GetAssignedRoom means a link row exists. The same mode
        ' is then passed to the condition parameters and to PerformMode.
        If FMCommon.IsSomething(assignedRoom) Then irmode = InsertUpateManager.Mode.Update
        mgr.AddConditionalParameter("xid", HID_TO_ROOM_XID, irmode)
        mgr.AddConditionalParameter("id1", Me.HID, irmode)
        ' id2 is the only data column, so moving an item to another room changes only this value.
        mgr.AddDataParameter("id2", rkvid)
        mgr.PerformMode(irmode)
    End Sub

    ''' <summary>
    ''' Ruft den in der DB aufzufindenden Raum ab in den der Inventareintrag mit der hid verlinkt ist
    ''' </summary>
    Private Function GetAssignedRoom(ds As ISHDataSource) As String

        Dim sQuery = "Select id2 from ish_torranor.pidx_assigns where id1 = @hid and xid = @xid"

        ' Filters by both the HID and the link type, so links of other types on the same HID are
        ' not returned.
        Dim result = ds.GetValue(sQuery, {ds.GetNewParameter("hid", Me.HID), ds.GetNewParameter("xid", HID_TO_ROOM_XID)})

        ' Nothing means no link row exists, and AssignToRoom then chooses insert.
        If result Is Nothing Then Return Nothing

        Return result.ToString
    End Function

    ''' <summary>
    ''' The caller picks the mode. It has to match whether the pidx and ot_inventar rows already
    ''' exist, because both writes use it.
    ''' </summary>
    Public Sub WriteToDB(ds As ISHDataSource, mode As ISH.BLL.InsertUpateManager.Mode)

        Dim mgr As InsertUpateManager = New InsertUpateManager(ds, "ISH_TORRANOR.OT_INVENTAR")
        mgr.AddDataParameter("Anlagennummer", Me.Anlagennummer)
        ' Barcode and Inventarnummer both get Inventarnummer, so the two columns always hold the
        ' same value after a save.
        mgr.AddDataParameter("Barcode", Me.Inventarnummer)
        mgr.AddDataParameter("Kostenstelle", Me.Kostenstelle)
        mgr.AddDataParameter("Inventarnummer", Me.Inventarnummer)
        mgr.AddDataParameter("Anforderungsnummer", Me.Anforderungsnummer)
        mgr.AddDataParameter("Typ", Me.Typ)
        mgr.AddDataParameter("Nummer", Me.Nummer)
        mgr.AddDataParameter("AnschaffKosten", Me.AnschaffKosten)
        mgr.AddDataParameter("AnschaffDatum", Me.AnschaffDatum)
        mgr.AddDataParameter("Laenge", Me.Laenge)
        mgr.AddDataParameter("Breite", Me.Breite)
        mgr.AddDataParameter("Hoehe", Me.Hoehe)
        mgr.AddDataParameter("Bezeichnung", Me.Bezeichnung)
        mgr.AddDataParameter("Anlagenklasse", Me.Anlagenklasse)
        mgr.AddDataParameter("Anlagenklasse_Unter", Me.Anlagenklasse_Unter)
        ' The If produces an Object, so an empty Integer? is sent as DBNull rather than 0.
        mgr.AddDataParameter("HerstellerID", If(Me.HerstellerId.HasValue, Me.HerstellerId, DBNull.Value))
        mgr.AddDataParameter("LieferantID", If(Me.LieferantId.HasValue, Me.LieferantId, DBNull.Value))

        Dim lagerid As Object = Nothing
        Dim lagername As Object = Nothing
        ' A store name is written only together with a store ID. If LagerID is Guid.Empty, both
        ' columns get Nothing even when LagerName is set.
        If Me.LagerID <> Guid.Empty Then
            lagerid = Me.LagerID
            lagername = Me.LagerName
        End If
        mgr.AddDataParameter("LagerID", lagerid)
        mgr.AddDataParameter("LagerName", lagername)
        mgr.AddDataParameter("BANFB", Me.BANFB)
        mgr.AddDataParameter("Abteilung", Me.Abteilung)
        mgr.AddDataParameter("Durchmesser", Me.Durchmesser)
        mgr.AddDataParameter("Ticketnummer", Me.Ticketnummer)
        mgr.AddDataParameter("MAC", Me.MAC)
        mgr.AddDataParameter("Model", Me.Model)
        mgr.AddDataParameter("BANFE", Me.BANFE)
        ' UID and HID are added as condition parameters for the given mode. They identify the
        ' detail row and tie it to the pidx row.
        mgr.AddConditionalParameter("UID", Me.UID, mode)
        mgr.AddConditionalParameter("HID", Me.HID, mode)

        ' The pidx row is written before the detail row. Load finds the item only when both rows
        ' exist.
        Me.PIDXEntry.WriteToDB(ds, mode)

        mgr.PerformMode(mode)
    End Sub

    ''' <summary>
    ''' Created once in the constructor and never replaced. The delegating properties and WriteToDB
    ''' depend on it being set.
    ''' </summary>
    Private Property PIDXEntry As PIDXEntry

End Class
