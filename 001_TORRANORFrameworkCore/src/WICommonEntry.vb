' Builds a device master data record in one of three ways: from an ITGADevice, from a uid, hid and
' manufacturer name, or by reading the table row for a hid through Load. When a name is given, the
' data-source constructors resolve it to a company id, inserting the company first if none exists.
' WriteToDB writes the record through InsertUpateManager. It either sends every column or, given
' another entry to compare with, only the columns that differ. All database steps use the data
' source kept in ds, so an entry from the parameterless constructor can neither resolve nor write.
Imports ISH.XMLStructure
Imports ISH.BLL
Imports ISH.BLL.Extensions
Imports TORRANOR.Framework.SvgHmeWriter
''' <summary>
''' Master data of one device, stored as one row of ish_torranor.ot_wi_common. The row is found by hid on
''' load and by uid on write.
''' </summary>
Public Class WICommonEntry
    Public Property HID As HID
    Public Property UID As System.Guid
    Public Property Anschaffungsdatum As Date?
    Public Property Baujahr As Date?
    Public Property Inbetriebnahme As Date?
    Public Property Typenbezeichnung As String
    Public Property Hersteller As String
    Public Property TechLebensende As Date?
    Public Property Kostenstelle As String
    Public Property Pruefnummer As String
    Public Property Inventarnummer As String
    Private SourceDataRow As System.Data.DataRow
    Private ds As ISHDataSource
#Disable Warning BC42105 ' Function hat für den Rückgabewert nicht immer einen Wert
    Public Sub New(ds As ISHDataSource, device As ITGADevice)
        ' Runs the four-argument constructor first, which may insert the manufacturer into
        ' t_firmenverwaltung. The With block then copies the device's fields, Hersteller included,
        ' over the values set there.
        Me.New(ds, device.UID, device.HID, device.Hersteller)
        With device
            Me.Anschaffungsdatum = .Anschaffungsdatum
            Me.Baujahr = .Baujahr
            Me.Inbetriebnahme = .Inbetriebnahme
            Me.Typenbezeichnung = .Typenbezeichnung
            Me.Hersteller = .Hersteller
            Me.TechLebensende = .TechLebensende
            Me.Kostenstelle = .Kostenstelle
            Me.Pruefnummer = .Pruefnummer
        End With
    End Sub
#Enable Warning BC42105 ' Function hat für den Rückgabewert nicht immer einen Wert
    Sub New()
    End Sub
    Public Sub New(ds As ISHDataSource, uid As System.Guid, hid As HID, hersteller As String)
        Me.UID = uid
        Me.HID = hid
        ' Must be assigned before the lookup below, which queries through it.
        Me.ds = ds
        ' A Nothing, empty or blank name skips the lookup and leaves Hersteller as Nothing.
        If Not String.IsNullOrWhiteSpace(hersteller) Then
#Disable Warning BC42016 ' Implizite Konvertierung von "'Object'" in "'String'".
            ' Stores the company autoid as text, so an id of 42 becomes Hersteller "42".
            Me.Hersteller = GetOrCreateHersteller(hersteller)
#Enable Warning BC42016 ' Implizite Konvertierung von "'Object'" in "'String'".
        End If
    End Sub
    ''' <summary>
    ''' Declared without a return type, so it returns Object, which callers convert to
    ''' WICommonEntry.
    ''' </summary>
    Public Shared Function Load(ds As ISHDataSource, hid As HID)
        Dim sql As String = "select * from ish_torranor.ot_wi_common where hid = @hid"
        Dim dt As System.Data.DataTable = ds.RunQuery(sql, {ds.GetNewParameter("hid", hid.ToString)})

        ' No row throws ArgumentException; when several rows match the hid, only the first is
        ' used.
        If dt.Rows.Count < 1 Then
            Throw New ArgumentException(String.Format("Zur HID '{0}' wurde kein OTWICOMMON-Eintrag gefunden.", hid))
        End If

        Dim dr As System.Data.DataRow = dt.Rows(0)
#Disable Warning BC42017 ' Die Konvertierung von "'Object'" in "'String'" kann zur Laufzeit fehlschlagen.
        ' Built with the parameterless constructor, so no manufacturer lookup runs and Hersteller
        ' keeps the raw column text.
        Dim wi As New WICommonEntry With {.HID = New HID(CType(dr("hid"), String))}
#Enable Warning BC42017 ' Die Konvertierung von "'Object'" in "'String'" kann zur Laufzeit fehlschlagen.
        With wi
            .UID = CType(dr("UID"), Guid)

            ' DBNull.ToString returns an empty string, so null columns become "". Only these text
            ' fields are read: the date properties stay Nothing, and Inventarnummer comes from the
            ' barcode column.
            .Hersteller = dr("hersteller").ToString
            .Inventarnummer = dr("barcode").ToString
            .Kostenstelle = dr("kostenstelle").ToString
            .Pruefnummer = dr("pruefnummer").ToString
            .Typenbezeichnung = dr("typenbezeichnung").ToString


            .SourceDataRow = dr
            .ds = ds
        End With
        Return wi
    End Function

    ''' <summary>
    ''' Queries the company by name. When FMCommon.IsSomething rejects the result, it creates the
    ''' company through FMFirmen.NewFirma with the category "Hersteller", queries again and returns
    ''' the autoid converted with CInt.
    ''' </summary>
    Function GetOrCreateHersteller(hersteller As String) As Integer
        If Not ISH.BLL.FMCommon.IsSomething(Me.ds.GetValue("select autoid from t_firmenverwaltung where firma = @firma", {ds.GetNewParameter("firma", hersteller)})) Then
            ISH.BLL.FMFirmen.NewFirma(Me.ds, hersteller, "Hersteller")
        End If
        Return CInt(Me.ds.GetValue("select autoid from t_firmenverwaltung where firma = @firma", {ds.GetNewParameter("firma", hersteller)}))
    End Function
    ''' <summary>
    ''' Sends hid and all date and text fields except Inventarnummer, whether or not they changed.
    ''' The uid is added through AddConditionalParameter with the same mode.
    ''' </summary>
    Sub WriteToDB(mode As ISH.BLL.InsertUpateManager.Mode)
        Dim m As New InsertUpateManager(ds, "ISH_torranor.ot_wi_common")
        m.AddDataParameter("hid", HID.ToString)
        m.AddDataParameter("anschaffungsdatum", Anschaffungsdatum)
        m.AddDataParameter("baujahr", Baujahr)
        m.AddDataParameter("inbetriebname", Inbetriebnahme)
        m.AddDataParameter("typenbezeichnung", Typenbezeichnung)
        m.AddDataParameter("hersteller", Hersteller)
        m.AddDataParameter("techlebensende", TechLebensende)
        m.AddDataParameter("Kostenstelle", Kostenstelle)
        m.AddDataParameter("Pruefnummer", Pruefnummer)
        m.AddConditionalParameter("uid", Me.UID, mode)
        m.PerformMode(mode, False, 0)
    End Sub


    ''' <summary>
    ''' Compares each field with existingData and sends only those that differ; a Nothing
    ''' existingData sends every field. hid is sent only on Insert.
    ''' </summary>
    Sub WriteToDB(mode As ISH.BLL.InsertUpateManager.Mode, existingData As WICommonEntry)
        Dim m As New InsertUpateManager(ds, "ISH_torranor.ot_wi_common")
        Dim changed As Boolean = False
        If mode = ISH.BLL.InsertUpateManager.Mode.Insert Then
            m.AddDataParameter("hid", HID.ToString)
        End If

        ' For Date?, Nullable.Equals is used, so a change to or from Nothing is picked up here.
        If existingData Is Nothing OrElse Not Nullable.Equals(existingData.Anschaffungsdatum, Anschaffungsdatum) Then
            m.AddDataParameter("anschaffungsdatum", Anschaffungsdatum)
            changed = True
        End If
        If existingData Is Nothing OrElse Not Nullable.Equals(existingData.Baujahr, Baujahr) Then
            changed = True
            m.AddDataParameter("baujahr", Baujahr)
        End If
        If existingData Is Nothing OrElse Not Nullable.Equals(existingData.Inbetriebnahme, Inbetriebnahme) Then
            changed = True
            m.AddDataParameter("inbetriebname", Inbetriebnahme)
        End If
        ' Strings are compared with VB's <>, which treats Nothing and "" as equal. A Kostenstelle
        ' that Load read as "" and is now Nothing therefore counts as unchanged and is not sent.
        If existingData Is Nothing OrElse existingData.Hersteller <> Hersteller Then
            changed = True
            m.AddDataParameter("hersteller", Hersteller)
        End If
        If existingData Is Nothing OrElse Not Nullable.Equals(existingData.TechLebensende, TechLebensende) Then
            changed = True
            m.AddDataParameter("techlebensende", TechLebensende)
        End If
        If existingData Is Nothing OrElse existingData.Kostenstelle <> Kostenstelle Then
            changed = True
            m.AddDataParameter("Kostenstelle", Kostenstelle)
        End If
        If existingData Is Nothing OrElse existingData.Pruefnummer <> Pruefnummer Then
            changed = True
            m.AddDataParameter("Pruefnummer", Pruefnummer)
        End If
        If existingData Is Nothing OrElse existingData.Typenbezeichnung <> Typenbezeichnung Then
            changed = True
            m.AddDataParameter("typenbezeichnung", Typenbezeichnung)
        End If

        m.AddConditionalParameter("uid", Me.UID, mode)
        ' Insert always runs; Update runs only when some field differs, so an Update against an
        ' identical entry makes no database call.
        If mode = InsertUpateManager.Mode.Insert OrElse changed Then
            m.PerformMode(mode, False, 0)
        End If
    End Sub

    ''' <summary>
    ''' Fields that are Nothing or empty are left out; with only Typenbezeichnung "X200" set, the
    ''' result is "Typenbezeichnung: X200".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return New Dictionary(Of String, String) From {{"Typenbezeichnung", Typenbezeichnung},
                                                       {"Hersteller", Hersteller},
                                                       {"Kostenstelle", Kostenstelle},
                                                       {"Pruefnummer", Pruefnummer},
                                                       {"Inventarnummer", Inventarnummer}}.ToStringWithoutEmptyValues
    End Function
End Class
