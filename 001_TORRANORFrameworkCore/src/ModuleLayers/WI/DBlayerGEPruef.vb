' Reads and writes inspection records of single devices, their electrical data and a property
' contact. Each inspection row in OT_WI_GEPRUEF is keyed by a Guid: InsertUpdateEPruef creates or
' updates it, and DeleteEPruef removes it together with the defect rows that reference it.
' Electrical data is one row per PIDX_UID in OT_WI_GEELDAT. SelectGePruefEmptyRow supplies a row
' with that table's columns, and InsertUpdateGePruefElData stores such a row, inserting or
' updating depending on ExistsElPruef and two flags.
Imports System.Data.Common
Imports ISH.XMLStructure
Imports ISH.BLL

Namespace ModuleLayers.WI
Public Class DBlayerGEPruef
    Inherits Data


#Region "Einzelne Prüfung"
    ''' <summary>
    ''' Returns all inspections of one HID, newest first. IDENT is the person's ident when the
    ''' PNR/DVERNR join finds a person, and otherwise the free prüfer text. The SQL names
    ''' ISH_TORRANOR tables directly and is run without PrepareSql.
    ''' </summary>
    Public Shared Function SelectEPruef(ds As ISHDataSource, pidx_hid As String) As DataTable
        Dim sql As String = "select ge.*,case when fms.ident is null then ge.pruefer_text else fms.ident end as IDENT, mgd.tuv_id as tuv from ISH_TORRANOR.OT_WI_GEPRUEF as ge" & vbNewLine
        sql &= "left join T_FMS_PERSON as fms on fms.PNR = ge.pruefer and fms.DVERNR = ge.pruefer_dvernr" & vbNewLine
        sql &= "left join ISH_TORRANOR.OT_MGD as mgd on ge.HID = mgd.HID" & vbNewLine
        sql &= "WHERE ge.hid=@pidx_hid" & vbNewLine
        sql &= "order by ge.pruef_dat desc" & vbNewLine
        Return ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@pidx_hid", pidx_hid)})
    End Function

    ''' <summary>
    ''' Updates the row with gePruefId when it is given; otherwise it creates a new Guid and inserts
    ''' a row. The id of the written row is returned in both cases.
    ''' </summary>
    Public Shared Function InsertUpdateEPruef(ds As ISHDataSource,
                                              gePruefId As Guid?,
                                              pidx_hid As String,
                                              pnr As String,
                                              prueferText As String,
                                              vonDat As DateTime, comment As String,
                                              preufArt As GePruefArt,
                                              pruefGrund As GePruefGrund,
                                              gehaeuse As Boolean,
                                              kabel As Boolean,
                                              stecker As Boolean,
                                              drehknopf As Boolean,
                                              schalter As Boolean,
                                              sicherung As Boolean,
                                              zubehoer As Boolean,
                                              anleitung As Boolean,
                                              unterlagen As Boolean,
                                              funktion As Boolean,
                                              aufschrift As Boolean,
                                              zustand As Boolean,
                                              kontrollLeuchten As Boolean,
                                              checkSonst As Boolean,
                                              checkSonstText As String,
                                              text_mangel As String,
                                              text_taetigkeit As String,
                                              checkRpe As Boolean,
                                              checkRiso As Boolean,
                                              checkIge As Boolean,
                                              checkIae As Boolean,
                                              valRpe As String,
                                              valRiso As String,
                                              valIge As String,
                                              valIae As String) As Guid


        Dim iuMan As New InsertUpateManager(ds, "ISH_TORRANOR.OT_WI_GEPRUEF")

        iuMan.AddDataParameter("hid", pidx_hid)
        iuMan.AddDataParameter("pruef_dat", vonDat)
        iuMan.AddDataParameter("comment", comment)
        ' pnr must not be Nothing, because Trim is called on it. Surrounding blanks and ';' are
        ' removed, so "1234;" is stored as "1234".
        iuMan.AddDataParameter("pruefer", pnr.Trim().Trim(";"c))
        ' DVERNR is set to "1" for any non-empty pnr. The test uses the untrimmed value, so " "
        ' stores an empty prüfer with DVERNR "1".
        iuMan.AddDataParameter("pruefer_dvernr", If(pnr = String.Empty, DBNull.Value, "1"))
        iuMan.AddDataParameter(GeEPruefFields.PRUEFER_TEXT, prueferText)
        iuMan.AddDataParameter("PRUEF_GRUND", pruefGrund)
        iuMan.AddDataParameter("PRUEF_ART", preufArt)
        iuMan.AddDataParameter("CHECK_GEHAEUSE", gehaeuse)
        iuMan.AddDataParameter("CHECK_KABELLEITUNGEN", kabel)
        iuMan.AddDataParameter("CHECK_STECKER", stecker)
        iuMan.AddDataParameter("CHECK_DREHKNOPF", drehknopf)
        iuMan.AddDataParameter("CHECK_SCHALTER", schalter)
        iuMan.AddDataParameter("CHECK_SICHERUNGSWERTE_OK", sicherung)
        iuMan.AddDataParameter("CHECK_ZUBEHOERTEILE", zubehoer)
        iuMan.AddDataParameter("CHECK_BEDIENUNGSANLEITUNG", anleitung)
        iuMan.AddDataParameter("CHECK_TECHUNTERLAGEN", unterlagen)
        iuMan.AddDataParameter("CHECK_KONTROLLLEUCHTEN", kontrollLeuchten)
        iuMan.AddDataParameter("CHECK_FUNKTION", funktion)
        iuMan.AddDataParameter("CHECK_AUFSCHRIFT", aufschrift)
        ' The CE, conformity and report checks are always written as NULL here.
        iuMan.AddDataParameter("CHECK_CE_ZEICHEN", DBNull.Value)
        iuMan.AddDataParameter("CHECK_KONFORM_ERKL", DBNull.Value)
        iuMan.AddDataParameter("CHECK_PRUEFBERICHT", DBNull.Value)
        iuMan.AddDataParameter("CHECK_SONST", checkSonst)
        iuMan.AddDataParameter("CHECK_SONST_TEXT", checkSonstText)
        iuMan.AddDataParameter("ZUSTAND_IN_ORDNUNG", zustand)
        ' Because VB treats Nothing as equal to String.Empty, both an empty and a Nothing defect
        ' or activity text are stored as NULL.
        iuMan.AddDataParameter("TEXT_MAENGEL", If(text_mangel <> String.Empty, text_mangel, DBNull.Value))
        iuMan.AddDataParameter("TEXT_TAETIGKEIT", If(text_taetigkeit <> String.Empty, text_taetigkeit, DBNull.Value))

        iuMan.AddDataParameter("CHECK_RPE", checkRpe)
        iuMan.AddDataParameter("CHECK_RISO", checkRiso)
        iuMan.AddDataParameter("CHECK_IGE", checkIge)
        iuMan.AddDataParameter("CHECK_IAE", checkIae)

        iuMan.AddDataParameter("VAL_RPE", valRpe)
        iuMan.AddDataParameter("VAL_RISO", valRiso)
        iuMan.AddDataParameter("VAL_IGE", valIge)
        iuMan.AddDataParameter("VAL_IAE", valIae)


        If gePruefId.HasValue Then
            iuMan.AddWhereParameter("id", gePruefId)
            iuMan.PerformUpdate()
        Else
            gePruefId = Guid.NewGuid()
            iuMan.AddDataParameter("id", gePruefId)
            iuMan.PerformInsert()
        End If

        Return gePruefId.Value

    End Function

    ''' <summary>
    ''' Deletes the inspection by id and then the defect rows linked to it through GEPRUEF_UID.
    ''' </summary>
    Public Shared Sub DeleteEPruef(ds As ISHDataSource, gePruefId As Guid)
        ds.ExcecuteNonQuery(" DELETE FROM ISH_TORRANOR.OT_WI_GEPRUEF WHERE ID=@id", New DbParameter() {ds.GetNewParameter("@id", gePruefId)})
        ds.ExcecuteNonQuery(" DELETE FROM ISH_TORRANOR.OT_MGD_MAENGEL WHERE GEPRUEF_UID=@id", New DbParameter() {ds.GetNewParameter("@id", gePruefId)})

    End Sub

    Public Shared Function SelectGeElData(ds As ISHDataSource, pidxUid As Guid) As DataTable
        Dim sql As String = "SELECT * FROM @schema.[OT_WI_GEELDAT] where PIDX_UID=@pidxuid"
        Return ds.RunQuery(PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@pidxuid", pidxUid)})
    End Function

    ''' <summary>
    ''' Counts a record as present when GetValue returns anything other than Nothing for the
    ''' PIDX_UID lookup.
    ''' </summary>
    Public Shared Function ExistsElPruef(ds As ISHDataSource, pidxUid As Guid) As Boolean
        Dim sql As String = "select pidx_uid from @schema.OT_WI_GEELDAT where pidx_uid=@uid"
        Dim uid = ds.GetValue(PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@uid", pidxUid)})
        Return uid IsNot Nothing
    End Function

    ''' <summary>
    ''' The condition 1=2 returns no rows but does return the table's columns, so NewRow gives a
    ''' detached row with the full OT_WI_GEELDAT layout.
    ''' </summary>
    Public Shared Function SelectGePruefEmptyRow(ds As ISHDataSource) As DataRow
        Dim sql As String = "select * from @schema.OT_WI_GEELDAT where 1=2"
        Dim table = ds.RunQuery(PrepareSql(sql))
        Return table.NewRow()
    End Function

    ''' <summary>
    ''' Every column of the row except PIDX_UID (compared case-insensitively) becomes a data value,
    ''' and PIDX_UID is always taken from pidxUid. A row is inserted only when insertEnabled is set
    ''' and none exists yet; otherwise it is updated when updateEnabled is set. With insertEnabled
    ''' True, an existing row and updateEnabled False, nothing is written.
    ''' </summary>
    Public Shared Sub InsertUpdateGePruefElData(ds As ISHDataSource, row As DataRow, pidxUid As Guid, insertEnabled As Boolean, updateEnabled As Boolean)
        Dim iuMan As New InsertUpateManager(ds, "ISH_TORRANOR.OT_WI_GEELDAT")
        For Each col As DataColumn In row.Table.Columns
            If col.ColumnName.ToLower() <> "pidx_uid" Then
                iuMan.AddDataParameter(col.ColumnName, If(row(col.ColumnName) Is Nothing, DBNull.Value, row(col.ColumnName)))
            End If
        Next

        If insertEnabled AndAlso Not ExistsElPruef(ds, pidxUid) Then
            'Einfügen
            iuMan.AddDataParameter("PIDX_UID", pidxUid)
            iuMan.PerformInsert()
        Else
            If updateEnabled Then
                'update
                iuMan.AddWhereParameter("PIDX_UID", pidxUid)
                iuMan.PerformUpdate()
            End If
        End If
    End Sub


#End Region


    ''' <summary>
    ''' Returns the phone directory columns for the property's contact person, whose number is
    ''' matched with ';' removed. Because of the left joins, a property without a contact still
    ''' gives one row of NULLs, and an unknown liegid gives no rows.
    ''' </summary>
    Public Shared Function SelectLiegKontakt(ds As ISHDataSource, liegID As String) As DataTable
        Dim sql As String = "select tel.* from T_LIEGENSCHAFT as lieg" & vbNewLine
        sql &= "left join T_FMS_Person as pers on  replace(lieg.KontaktLiegenschaft,';','') =pers.PNR" & vbNewLine
        sql &= "left join T_telvz_vwMitarbeiterErw as tel on pers.PNR = tel.Id" & vbNewLine
        sql &= "where liegid=@liegid" & vbNewLine
        Return ds.RunQuery(PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@liegid", liegID)})
    End Function

End Class
End Namespace
