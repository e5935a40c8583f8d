' Builds and runs the list of devices due for inspection, and changes or looks up single devices
' by HID or barcode. SelectGeraeteZumPruefen unites two result sets: private devices with a
' derived device kind and status, and household devices with a simpler status. Both sets share one
' column layout. SelectTaeglichNeueGeraete reuses that list and keeps only the rows created on the
' previous day, using the CRDATSORT column. GeraetAusscheiden writes a retirement through the
' element layer, and ExistsItemByBarcode searches inspection rows under a root HID.
Imports ISH.XMLStructure
Imports ISH.BLL
Imports System.Data.Common

Namespace ModuleLayers.WI
Public Class DBLayerIGP
    Inherits Data


    Public Shared Function SelectGeraeteZumPruefen(ds As ISHDataSource, HID As String) As DataTable
        Dim sql As String = "SELECT pidx.UID,pidx.HID,pruef.PERS_NAME,pers.DSTNRZK,pruef.GE_BARCODE,eldat.EL_FABNR,eldat.EL_INVNR," & vbNewLine
        ' The room text is only used when both TUERSNR and nutzung are present; if either is NULL
        ' the joined text is NULL and AORT_RAUM is used instead.
        sql &= "isnull(qrr.TUERSNR + ' ' + qrr.nutzung,pruef.AORT_RAUM) as AORT_RAUM,eldat.EL_HERSTELLER,eldat.EL_TYPE,mt.INS_DATEMT," & vbNewLine
        ' Nummer is the text after the last '-' of the HID: for "A-B-17", reverse gives "71-B-A",
        ' the '-' is at position 3, and RIGHT takes 2 characters, giving "17". A HID without '-'
        ' gives a length of -1.
        sql &= "right(pidx.hid,charindex('-',reverse(pidx.hid))-1) as Nummer,'Privatgerät' as Typ_Name,pidx.TYPE_UID," & vbNewLine
        '--------- Statusermittlung -------------
        sql &= "case" & vbNewLine
        ' The nested cases pick the first flag that is not 0, in this order: Kaffee, Wasserkocher,
        ' Kühlschrank, Radio, Tischlampe, then the user text. A device with both the coffee and
        ' radio flags set shows 'Kaffeemaschine'. A NULL flag never matches, and if nothing
        ' matches the result is ''.
        sql &= " when elart_kaffee <> 0 then 'Kaffeemaschine' " & vbNewLine
        sql &= " else " & vbNewLine
        sql &= " case " & vbNewLine
        sql &= "  when elart_wasserkocher  <> 0 then 'Wasserkocher' " & vbNewLine
        sql &= "  else" & vbNewLine
        sql &= "  case " & vbNewLine
        sql &= "  when elart_kuehlschrank  <> 0 then 'Kühlschrank' " & vbNewLine
        sql &= "  else" & vbNewLine
        sql &= "   case " & vbNewLine
        sql &= "   when elart_radio  <> 0 then 'Radio' " & vbNewLine
        sql &= "   else" & vbNewLine
        sql &= "     case " & vbNewLine
        sql &= "    when elart_tischlampe  <> 0 then 'Tischlampe' " & vbNewLine
        sql &= "    else" & vbNewLine
        sql &= "      case " & vbNewLine
        sql &= "     when elart_benutzer  <> 0 then ELART_BENUTZER_TEXT " & vbNewLine
        sql &= "     else" & vbNewLine
        sql &= "       ''" & vbNewLine
        sql &= "     end" & vbNewLine
        sql &= "    end" & vbNewLine
        sql &= "   end" & vbNewLine
        sql &= "  end" & vbNewLine
        sql &= " end" & vbNewLine
        sql &= "end as elart," & vbNewLine

        sql &= "case" & vbNewLine
        ' The codes are checked in this order: GE_STATE 120 gives 100, a retirement date gives
        ' 200, STATE 10 with operation allowed gives 300, and anything else gives 400.
        sql &= " when pruef.GE_STATE=120 then 100" & vbNewLine
        sql &= " else" & vbNewLine
        sql &= " case" & vbNewLine
        sql &= "  when ISNULL(pruef.GE_AUSDAT,'') <> '' then 200" & vbNewLine
        sql &= "  else" & vbNewLine
        sql &= "  case" & vbNewLine
        sql &= "   when pidx.STATE=10 AND pruef.GE_BETRIEB_JA = 1 then 300 else 400" & vbNewLine
        sql &= "  end" & vbNewLine
        sql &= " end" & vbNewLine
        sql &= "end as GE_FAKE_STATUS," & vbNewLine

        sql &= " case " & vbNewLine
        sql &= "  when pruef.GE_STATE=120 then 'Noch nicht überprüft'" & vbNewLine
        sql &= " else" & vbNewLine
        ' The text adds an overdue check that comes before the retirement check. For that reason
        ' the text can read 'Prüfung ausstehend' while GE_FAKE_STATUS still holds 200 or 300.
        sql &= "case when mt.ins_datemt <= dbo.ToX14Date(getdate()) AND pruef.GE_BETRIEB_JA = 1 then 'Prüfung ausstehend'" & vbNewLine
        sql &= "  else" & vbNewLine
        sql &= "  case" & vbNewLine
        sql &= "   when ISNULL(pruef.GE_AUSDAT,'') <> '' then 'Ausgeschieden'" & vbNewLine
        sql &= "   else" & vbNewLine
        sql &= "   case" & vbNewLine
        sql &= "    when pidx.STATE=10 AND pruef.GE_BETRIEB_JA = 1 then 'Aktiv' else 'Darf nicht verwendet werden'" & vbNewLine
        sql &= "   end" & vbNewLine
        sql &= "  end" & vbNewLine
        sql &= " end" & vbNewLine
        sql &= "end as GE_FAKE_STATUS_TEXT," & vbNewLine
        '------------------------------------
        sql &= "Convert(nvarchar(20), pidx.crdat, 112) + replace(CONVERT(nvarchar(20),pidx.crdat,108),':','') as CRDATSORT," & vbNewLine
        ' NULLIF turns an empty INS_DATEPLASTROCESSED into NULL, so ISNULL falls back to
        ' INS_DATELAST. The processed date wins when both are set.
        sql &= "case when ISNULL(mt.INS_DATEPLASTROCESSED,'') <> '' or ISNULL(mt.INS_DATELAST,'') <> '' then dbo.FromX14Date(ISNULL(NULLIF(mt.INS_DATEPLASTROCESSED,''),mt.INS_DATELAST)) else NULL end as PRUEFDAT," & vbNewLine
        sql &= "case when ISNULL(mt.INS_DATELAST,'') <> '' then dbo.FromX14Date(mt.INS_DATELAST) else NULL end as MT_DATELAST," & vbNewLine
        sql &= "case when ISNULL(mt.INS_DATEMT,'') <> '' then dbo.FromX14Date(mt.INS_DATEMT) else NULL end as MT_DATEMT," & vbNewLine
        sql &= "case when ISNULL(pruef.GE_AUSDAT,'') <> '' then dbo.FromX14Date(pruef.GE_AUSDAT) else NULL end as AUSDAT_R" & vbNewLine
        sql &= "FROM @schema.PIDX as pidx" & vbNewLine
        sql &= "INNER JOIN @schema.[OT_INTERNE_ELPRUEF] as pruef on pidx.UID = pruef.UID" & vbNewLine
        sql &= "LEFT JOIN (select * FROM @schema.MT_INSLIST WHERE ISNULL(INS_ID,0) > 0) as mt on pidx.UID = mt.PIDX_UID" & vbNewLine
        sql &= "LEFT JOIN @schema.OT_WI_GEELDAT as eldat on pidx.UID = eldat.PIDX_UID" & vbNewLine
        ' PERS_PNR is matched with ';' removed, so values stored as "1234;" still find the person.
        sql &= "left join T_FMS_Person as pers on replace(pruef.PERS_PNR,';','')=pers.PNR" & vbNewLine
        ' Rooms are reached only through assignments with this fixed XID, with HID as ID1 and the
        ' room id as ID2.
        sql &= "left join ish_torranor.PIDX_ASSIGNS as asg on pidx.HID=asg.ID1 and asg.XID = '7A76CB2F-E6CC-4DCB-AA76-24C8F21749DF'" & vbNewLine
        sql &= "left join QRR_RAUM as qrr on asg.ID2 = qrr.RKV_ID" & vbNewLine
        sql &= "WHERE pidx.TYPE_UID = '" & FixedGUIDs.IGP_Internes_Geraet.ToString() & "' AND pidx.HID like @hid + '%' AND pidx.[STATE] in (10,20)" & vbNewLine

        ' UNION ALL takes its column names from the first SELECT, so the second part must keep the
        ' same column count and order. Its unaliased 'Hausgerät' ends up under Typ_Name.
        sql &= "union all" & vbNewLine

        sql &= "SELECT pidx.UID,pidx.HID,pruef.PERS_NAME,pers.DSTNRZK,pruef.GE_BARCODE,eldat.EL_FABNR,eldat.EL_INVNR," & vbNewLine
        sql &= "isnull(qrr.TUERSNR + ' ' + qrr.nutzung,pruef.AORT_RAUM) as AORT_RAUM,eldat.EL_HERSTELLER,eldat.EL_TYPE,mt.INS_DATEMT," & vbNewLine
        sql &= "right(pidx.hid,charindex('-',reverse(pidx.hid))-1) as Nummer,'Hausgerät',pidx.TYPE_UID," & vbNewLine
        sql &= "elart_benutzer_text as elart," & vbNewLine
        ' Household devices get status 300 or 200 from STATE alone, so 100, 400 and the overdue
        ' text never appear for them.
        sql &= "case when pidx.STATE=10 then 300 else 200 end as GE_FAKE_STATUS," & vbNewLine
        sql &= "case when pidx.STATE=10 then 'Aktiv' else 'Ausgeschieden' end as GE_FAKE_STATUS_TEXT," & vbNewLine
        sql &= "Convert(nvarchar(20), pidx.crdat, 112) + replace(CONVERT(nvarchar(20),pidx.crdat,108),':','') as CRDATSORT," & vbNewLine
        sql &= "case when ISNULL(mt.INS_DATEPLASTROCESSED,'') <> '' or ISNULL(mt.INS_DATELAST,'') <> '' then dbo.FromX14Date(ISNULL(NULLIF(mt.INS_DATEPLASTROCESSED,''),mt.INS_DATELAST)) else NULL end as PRUEFDAT," & vbNewLine
        sql &= "case when ISNULL(mt.INS_DATELAST,'') <> '' then dbo.FromX14Date(mt.INS_DATELAST) else NULL end as MT_DATELAST," & vbNewLine
        sql &= "case when ISNULL(mt.INS_DATEMT,'') <> '' then dbo.FromX14Date(mt.INS_DATEMT) else NULL end as MT_DATEMT," & vbNewLine
        sql &= "case when ISNULL(pruef.GE_AUSDAT,'') <> '' then dbo.FromX14Date(pruef.GE_AUSDAT) else NULL end as AUSDAT_R" & vbNewLine
        sql &= "FROM @schema.PIDX as pidx" & vbNewLine
        sql &= "INNER JOIN @schema.[OT_INTERNE_ELPRUEF] as pruef on pidx.UID = pruef.UID" & vbNewLine
        sql &= "LEFT JOIN (select * FROM @schema.MT_INSLIST WHERE ISNULL(INS_ID,0) > 0) as mt on pidx.UID = mt.PIDX_UID --MT_INSLIST nur aktive Instanze abfragen sonst kommen die Zeilen mehrfach!" & vbNewLine
        sql &= "LEFT JOIN @schema.OT_WI_GEELDAT as eldat on pidx.UID = eldat.PIDX_UID" & vbNewLine
        sql &= "left join T_FMS_Person as pers on replace(pruef.PERS_PNR,';','')=pers.PNR" & vbNewLine
        sql &= "left join ish_torranor.PIDX_ASSIGNS as asg on pidx.HID=asg.ID1 and asg.XID = '7A76CB2F-E6CC-4DCB-AA76-24C8F21749DF'" & vbNewLine
        sql &= "left join QRR_RAUM as qrr on asg.ID2 = qrr.RKV_ID" & vbNewLine
        sql &= "WHERE pidx.TYPE_UID = '" & FixedGUIDs.IGP_Hausgeraet.ToString() & "' AND pidx.HID like @hid + '%' AND pidx.[STATE] in (10,20)" & vbNewLine


        ' The device types are built into the SQL text, and only the HID prefix is passed as a
        ' parameter.
        Return ds.RunQuery(PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@hid", If(HID, String.Empty))})

    End Function

    Public Shared Function SelectTaeglichNeueGeraete(ds As ISHDataSource, HID As String) As DataTable
        Dim tab = SelectGeraeteZumPruefen(ds, HID)

        ' CRDATSORT is a fixed-width yyyyMMddHHmmss string, so string comparison follows time
        ' order. Both bounds are exclusive, so a row created exactly at midnight at the start of
        ' yesterday is not included. The full list is loaded first and then filtered in memory.
        Dim dv As New DataView(tab, "CRDATSORT > '" & Now.AddDays(-1).Date.ToString("yyyyMMdd000000") & "' AND CRDATSORT < '" & Now.Date.ToString("yyyyMMdd000000") & "'", "", DataViewRowState.CurrentRows)
        Return dv.ToTable()

    End Function

    ''' <summary>
    ''' Retires a device: it sets the retirement date (the given date or now), makes the element
    ''' inactive, and clears both operation flags. After that the private-device status can no
    ''' longer be 300.
    ''' </summary>
    Public Shared Sub GeraetAusscheiden(ds As ISHDataSource, infrastructureContainer As InfrastructureContainer, HID As String, ausDate As DateTime?, userId As Integer)
        Dim pidxEntry As PIDXEntry = DataElements.SelectElement(ds, New HID(HID), "")
        Dim pidxRow = DataElements.SelectFullElement(ds, pidxEntry)

        ' Only the HID is used to find the element, so an unknown HID fails at these row accesses
        ' or earlier.
        pidxRow("GE_AUSDAT") = If(ausDate.HasValue, ausDate.Value.ToX14DateNulled(), Now.ToX14DateNulled())
        pidxRow("STATE") = PIDXEntryState.Inactive
        pidxRow("GE_BETRIEB_JA") = False
        pidxRow("GE_BETRIEB_NEIN") = False
        DataElements.UpdateDataElements(ds, infrastructureContainer, pidxRow.Table, False, userId)
    End Sub

    ''' <summary>
    ''' Returns the HID of the first inspection row under rootHID that has this barcode, or an empty
    ''' string when there is none. The match is a plain prefix test with Left/len. With several hits
    ''' the row order is not defined, because there is no ORDER BY.
    ''' </summary>
    Public Shared Function ExistsItemByBarcode(ds As ISHDataSource, barcode As String, rootHID As String) As String
        Dim sql As String = "SELECT * FROM @schema.OT_INTERNE_ELPRUEF WHERE Left(HID,len(@roothid))=@roothid AND GE_BARCODE=@barcode"
        Dim table As DataTable = ds.RunQuery(PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@roothid", rootHID), ds.GetNewParameter("@barcode", barcode)})
        Dim hid As String

        If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
            hid = table.Rows(0)("HID").ToString()
        Else
            hid = String.Empty
        End If
        Return hid
    End Function


End Class
End Namespace
