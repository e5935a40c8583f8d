' Reads and writes the SQL data behind IT component documentation: import log records, users'
' component confirmations and a flat export of active components. InsertImportLogHeader returns a
' Guid made in code, which callers pass to InsertImportLog as the header key for each imported
' row. SelectImportLogHeaders reads the headers of one ImportType back, newest first.
' GetItDocUniverse builds a DataSet from GetItDocUniverseData and, on request, from
' GetJALVOTIA_IXSALOR_Ausgabe. That method picks components whose LAGERID change-tracking entries
' match a given old and new value, the same entries GetItLagerChanged lists.
Imports System.Data.Common
Imports ISH.XMLStructure
Imports PMDataImport
Imports TORRANOR.Framework.Core.FixedGUIDs
Imports TORRANOR.Framework.Core.ModuleLayers.ServiceNow
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc.ZellRefAssign
Imports RKVView.BLL
Imports ISH.Model
Imports System.Data.SqlClient
Imports PMRuntime
Imports ISH2DEngine
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc.Status
Namespace ModuleLayers.ITDoc
Partial Public Class DBLayerITDoc
    Inherits Data
    Public Shared Function GetKomponentGroupHID(ds As ISHDataSource, TYPE_UID As String) As String
        ' Single quotes in TYPE_UID are doubled so the value stays inside the SQL literal, e.g.
        ' a'b becomes 'a''b'.
        Dim sql As String = "SELECT HID FROM @schema.PIDX WHERE SERIALNR2 = '" & Replace(TYPE_UID, "'", "''") & "' and HID like 'Komponenten%'"
        Return ds.GetValue(Data.PrepareSql(sql))
    End Function
    Public Enum ImportType
        None = 0
        IT = 1
        Inventar = 2
    End Enum
    Public Shared Function InsertImportLogHeader(ds As ISHDataSource, fileName As String, userID As Integer, art As ImportType) As Guid
        ' The key is created here rather than by the database, so it can be returned without
        ' reading the row back.
        Dim uid As Guid = Guid.NewGuid()
        Dim sql As String = "INSERT INTO @schema.OT_IT_IMPORTLOG_HEADER (UID,Filename,CRDAT,CRUID,ImportTYPE) VALUES (@uid,@file,getdate(),@userid,@type)"
        ds.ExcecuteNonQuery(PrepareSql(sql),
                            ds.GetNewParameter("@file", fileName),
                            ds.GetNewParameter("@userid", userID),
                            ds.GetNewParameter("@uid", uid),
                            ds.GetNewParameter("@type", CInt(art))
                            )
        Return uid
    End Function
    Public Shared Sub InsertImportLog(ds As ISHDataSource, headerUID As Guid, pidxUID As String, importType As String)
        Dim sql As String = "INSERT INTO @schema.OT_IT_IMPORTLOG (HEADER_UID,PIDX_UID,IMPORT_TYPE) VALUES (@huid,@puid,@type)"
        ds.ExcecuteNonQuery(PrepareSql(sql),
                            ds.GetNewParameter("@huid", headerUID),
                            ds.GetNewParameter("@puid", pidxUID),
                            ds.GetNewParameter("@type", importType)
                            )
    End Sub
    Public Shared Function SelectImportLogHeaders(ds As ISHDataSource, art As ImportType) As DataTable
        Dim sql As String = "SELECT h.UID, h.Filename,h.CRDAT,i.Name as [User]" & vbNewLine
        sql &= "FROM @schema.OT_IT_IMPORTLOG_HEADER as h" & vbNewLine
        ' The inner join drops any header whose CRUID has no matching ixuser row.
        sql &= "INNER JOIN ixuser as i on h.CRUID = i.Id" & vbNewLine
        ' VB turns the enum into its numeric text here, e.g. "WHERE h.ImportTYPE = 2" for
        ' Inventar, which matches the integer written by InsertImportLogHeader.
        sql &= "WHERE h.ImportTYPE = " & art & vbNewLine
        sql &= "ORDER BY h.CRDAT desc"
        Return ds.RunQuery(PrepareSql(sql))
    End Function

    ''' <summary>
    ''' Selects all component confirmations
    ''' </summary>
    Public Shared Function SelectComponentConfirmations(ds As ISHDataSource) As DataTable
        ' An empty pnr means the overload below adds no person filter.
        Return SelectComponentConfirmations(ds, String.Empty)
    End Function

    ''' <summary>
    ''' Selects all component confirmations
    ''' </summary>
    Public Shared Function SelectComponentConfirmations(ds As ISHDataSource, pnr As String) As DataTable
        Dim sql As String
        ' Only active components (STATE 10, HID starting with Komponenten) that have a user PNR
        ' are returned. Semicolons are removed from Anwender_PNR before matching persons and
        ' rooms. Each room label uses TUERSNR, else RAUMBUCHNUMMER, else RKV_ID, plus the usage.
        ' For example, an empty TUERSNR, RAUMBUCHNUMMER R12 and NUTZUNG Lager give "R12 - Lager".
        ' The gbl subquery keeps only the newest log row per pidx_hid (ROW_NUMBER by CRDAT desc,
        ' rn = 1), and BESTAETIGT is 1 only when that row has a Bestaetigt_am date.
        sql = String.Format("select kom.hid
					, gbl.pidx_hid
					, p.[NAME]
					, t.[NAME] as Art
					, kom.kom_hersteller
					, kom.Model
					, p.SERIALNR
					, p.SERIALNR2
					, kom.kom_komponente
					, pers.IDENT
					, gbl.Bestaetigt_am as DateProcessed
					, case
						when r1.TUERSNR <> ''
							then r1.TUERSNR
						else
							case
								when r1.RAUMBUCHNUMMER <> ''
									then r1.RAUMBUCHNUMMER
								else r1.RKV_ID
								end
						end + ' - ' + r1.NUTZUNG as raum1
					, case
						when r2.TUERSNR <> ''
							then r2.TUERSNR
						else
							case
								when r2.RAUMBUCHNUMMER <> ''
									then r2.RAUMBUCHNUMMER
								else r2.RKV_ID
								end
						end + ' - ' + r2.NUTZUNG as raum2
					, asg.id2  as rkv_id1
					, bel.RKV_ID as rkv_id2
					, kom.Anwender_PNR--,
					, convert(bit, case when gbl.Bestaetigt_am is NULL then 0 else 1 end) as [BESTAETIGT]
					, NULL as tageoffen
					, NULL as TYPE_NAME
					, NULL as ASSIGN_UID
					, NULL as INS_ID
					, gbl.Bestaetigt_am
					, gbl.batchid
					, gbl.bestaetigt_status as bestaetigt_log
				from ISH_TORRANOR.OT_IT_KOMPONENTE kom
				inner join t_fms_person pers on REPLACE(kom.Anwender_PNR, ';', '') = pers.PNR
				inner join ISH_TORRANOR.PIDX p on kom.UID = p.UID
				inner join ISH_TORRANOR.TYPES as t on p.TYPE_UID = t.TYPE_UID
				left join (SELECT * FROM ISH_TORRANOR.PIDX_ASSIGNS where XID = '{0}') asg
						on kom.HID = asg.id1
				left join (select db.PNR, dbr.RKV_ID
						from T_FM_BELEGPERS db
									inner join T_FM_BELEGPERS_RAUM dbr
													on db.RAUMNR = dbr.RAUMNR and db.VERSION_ID = dbr.VERSION_ID
									inner join T_FM_VERSION ver on db.VERSION_ID = ver.ID and ver.Bestand <> 0) bel
						on REPLACE(kom.Anwender_PNR, ';', '') = bel.PNR
				left join QRR_RAUM r1 on asg.id2 = r1.RKV_ID
				left join QRR_RAUM r2 on bel.RKV_ID = r2.RKV_ID
				left join (select Bestaetigt_am, pidx_hid, batchid, bestaetigt_status
						from (select Bestaetigt_am,
											pidx_hid,
											CRDAT,
											ROW_NUMBER() OVER (PARTITION BY pidx_hid ORDER BY CRDAT desc) rn,
											batchid,
											bestaetigt_status
								from ISH_TORRANOR.OT_IT_Geraete_Bestaetigung_Log) a
						where rn = 1) gbl
						on gbl.pidx_hid = kom.HID
				where ISNULL(kom.Anwender_PNR, '') <> ''
					and p.HID like 'Komponenten%'
					and p.STATE = 10", QuadrigaStandortAssignType.ToString())

        ' The filter is a prefix match, so pnr 123 also matches stored values such as 1234 or
        ' 123;.
        If pnr <> String.Empty Then
            sql &= " and kom.Anwender_PNR like @pnr + '%'" & vbNewLine
        End If

        ' The ORDER BY is appended last so it follows the optional pnr condition.
        sql &= "order by pers.ident, p.[NAME]" & vbNewLine

        ' @pnr is always supplied, as DBNull when empty, but the SQL only refers to it when the
        ' filter was appended.
        Return ds.RunQuery(PrepareSql(sql),
                           ds.GetNewParameter("@pnr", If(pnr <> String.Empty, CObj(pnr), DBNull.Value)))
    End Function

    ''' <summary>
    ''' Returns one row per active component and room assignment; a component with several
    ''' PIDX_ASSIGNS rows appears once per assignment.
    ''' </summary>
    Public Shared Function GetItDocUniverseData(ds As ISHDataSource) As DataTable
        Dim params As New List(Of System.Data.Common.DbParameter)
        ' Each alias is built as table prefix, type tag (txt, dat, dez, num, pnr) and field name,
        ' e.g. kom_dat_kom_asd for a date from the component table. The WHERE on pid.[STATE] drops
        ' components with no PIDX row despite the left join. Objects are matched on the first ten
        ' characters of the room id against LIEGID-OBJID.
        Dim sql As String = "select kom.kom_komponente as [kom_txt_Nummer],
 kom.kom_lieferant as [kom_txt_kom_lieferant],
 kom.kom_konfiguration as [kom_txt_kom_konfiguration],
 kom.kom_asd as [kom_dat_kom_asd],
 kom.kom_ask as [kom_dez_kom_ask],
 kom.kom_ansprechp as [kom_txt_kom_ansprechp],
 kom.kom_hersteller as [kom_txt_kom_hersteller],
 kom.kom_garantie as [kom_num_kom_garantie],
 kom.kom_g_frist_kurz as [kom_txt_kom_g_frist_kurz],
 kom.kom_installation as [kom_txt_dat_installation],
 kom.kom_kostenstelle as [kom_txt_kom_kostenstelle],
 kom.kom_endegarantie as [kom_dat_kom_endegarantie], 
 kom.Abteilung as [kom_txt_Abteilung],
 kom.IPAdresse as [kom_txt_IPAdresse],
 kom.Telefonnummer as [kom_txt_Telefonnummer],
 kom.Pidnummer as [kom_txt_Pidnummer],
 kom.Inventarnummer as [kom_txt_Inventarnummer],
 kom.MAC as [kom_txt_MAC],
 kom.Switch as [kom_txt_Switch],
 kom.Switchport as [kom_txt_Switchport],
 kom.Outlet as [kom_txt_Outlet],
 kom.Doseneinsatz as [kom_txt_Doseneinsatz],
 kom.Netzwerkname as [kom_txt_Netzwerkname],
 kom.Sttzpunkt as [kom_txt_Sttzpunkt],
 kom.Zoll as [kom_txt_Zoll],
 kom.Aufloesung as [kom_txt_Aufloesung],
 kom.HZ as [kom_txt_HZ],
 kom.Reaktionszeit as [kom_txt_Reaktionszeit],
 kom.Kontrastrate as [kom_txt_Kontrastrate],
 kom.Stromverbrauch as [kom_txt_Stromverbrauch],
 kom.Model as [kom_txt_Model],
 kom.DruckerTyp as [kom_txt_DruckerTyp],
 kom.SeitenProMinute as [kom_txt_SeitenProMinute],
 kom.Speicher as [kom_txt_Speicher],
 kom.CPU as [kom_txt_CPU],
 kom.Taktrate as [kom_txt_Taktrate],
 kom.RAM as [kom_txt_RAM],
 kom.Festplatte as [kom_txt_Festplatte],
 kom.CDROM as [kom_txt_CDROM],
 kom.Grafikkarte as [kom_txt_Grafikkarte],
 kom.Netzwerkkarte as [kom_txt_Netzwerkkarte],
 kom.Seilschloss as [kom_dez_Seilschloss],
 kom.LagerID as [kom_txt_LagerID],
 kom.LagerName as [kom_txt_LagerName],
 kom.Anwender_PNR as [kom_pnr_Anwender],
 kom.Ausgabedatum as [kom_dat_Ausgabedatum],
 typ.NAME as [typ_txt_NAME],
 obj.BEZ as [obj_txt_BEZ],
 rum.TUERSNR as [rum_txt_TUERSNR],
 rum.NUTZUNG as [rum_txt_NUTZUNG],
 pid.AUSDAT as [pid_dat_AUSDAT],
 pid.SERIALNR as [pid_txt_SERIALNR],
 pid.Name as [pid_txt_name],
 pid.COMMENT as [pid_txt_COMMENT],
 pid.HID as [pid_txt_HID],
 pid.UID as [pid_txt_UID]
 from ISH_TORRANOR.OT_IT_KOMPONENTE as kom
 left join ISH_TORRANOR.PIDX as pid on kom.HID = pid.HID
 left join ISH_TORRANOR.PIDX_ASSIGNS as pas on kom.HID = pas.ID1
 left join QRR_RAUM as rum on pas.ID2 = rum.RKV_ID
 left join ISH_TORRANOR.TYPES as typ on pid.TYPE_UID = typ.TYPE_UID
 left join T_OBJEKT as obj on LEFT(pas.ID2,10) = obj.LIEGID + '-' + obj.OBJID
 where pid.[STATE] = 10 and kom.HID like 'Komponenten%' 
"
        ' The parameter list is empty; 600 is passed as the timeout because this query covers
        ' every active component.
        Return ds.RunQueryTimeOut(sql, 600, params.ToArray)
    End Function

    ''' <summary>
    ''' Lists change-tracking rows in which a component's LAGERID moved from exactly oldLagerId to
    ''' newLagerId.
    ''' </summary>
    Public Shared Function GetItLagerChanged(ds As ISHDataSource, oldLagerId As String, newLagerId As String) As DataTable
        Dim params As New List(Of System.Data.Common.DbParameter)
        Dim sql As String = " select  
 chg.AuditID as [chg_num_AuditID],
 chg.[Type] as [chg_txt_Type],
 chg.TableName as [chg_txt_TableName],
 chg.PrimaryKeyField as [chg_txt_PrimaryKeyField],
 chg.PrimaryKeyValue as [chg_txt_PrimaryKeyValue],
 chg.FieldName as [chg_txt_FieldName],
 chg.OldValue as [chg_txt_OldValue],
 chg.NewValue as [chg_txtNewValue],
 chg.UpdateDate as [chg_dat_UpdateDate],
 chg.UserName as [chg_txt_UserName]
 from T_FM_CHANGETRACKING chg
 where TableName = 'OT_IT_KOMPONENTE' and FieldName = '[LAGERID]' 
 and OldValue = @oldValue and NewValue = @newValue
"
        params.Add(ds.GetNewParameter("@oldValue", oldLagerId))
        params.Add(ds.GetNewParameter("@newValue", newLagerId))
        Return ds.RunQueryTimeOut(sql, 600, params.ToArray)
    End Function


    ''' <summary>
    ''' Returns active components whose UID appears among the LAGERID changes from oldLagerId to
    ''' newLagerId. A component with several such changes still yields one row, since the match uses
    ''' IN.
    ''' </summary>
    Public Shared Function GetJALVOTIA_IXSALOR_Ausgabe(ds As ISHDataSource, oldLagerId As String, newLagerId As String) As DataTable
        Dim params As New List(Of System.Data.Common.DbParameter)
        Dim sql As String = " select
typ.NAME as [typ_txt_NAME],
 kom.kom_hersteller as [kom_txt_kom_hersteller],
 kom.Model as [kom_txt_Model],
 pid.SERIALNR as [pid_txt_SERIALNR],
 kom.Ausgabedatum as [kom_dat_Ausgabedatum],
 kom.Abteilung as [kom_txt_Abteilung]
 from ISH_TORRANOR.OT_IT_KOMPONENTE as kom
 left join ISH_TORRANOR.PIDX as pid on kom.HID = pid.HID
 left join ISH_TORRANOR.TYPES as typ on pid.TYPE_UID = typ.TYPE_UID
 where pid.[STATE] = 10 and kom.HID like 'Komponenten%' 
 and convert(nvarchar(36), pid.UID) in (
 select  
 chg.PrimaryKeyValue as [chg_txt_PrimaryKeyValue]
 from T_FM_CHANGETRACKING chg
 where TableName = 'OT_IT_KOMPONENTE' and FieldName = '[LAGERID]' 
 and OldValue = @oldValue and NewValue = @newValue
 )
"
        params.Add(ds.GetNewParameter("@oldValue", oldLagerId))
        params.Add(ds.GetNewParameter("@newValue", newLagerId))
        Return ds.RunQueryTimeOut(sql, 600, params.ToArray)
    End Function
    ''' <summary>
    ''' Names given to the tables that GetItDocUniverse puts into its DataSet.
    ''' </summary>
    Public Structure ItDocUniTableNames
        Const Komponenten = "Komponenten"
        Const JALVOTIA_IXSALOR_Ausgabe = "JALVOTIA_IXSALOR_Ausgabe"
        Const JALVOTIA_IXRERIO_Ausgabe = "JALVOTIA_IXRERIO_Ausgabe"
    End Structure

    Public Enum KomponentennummerExistingUniqueEnum
        NotUnique = 0
        NotExisting = 1
        Valid = 2
    End Enum

    ''' <summary>
    ''' Both optional sections call GetJALVOTIA_IXSALOR_Ausgabe with the same old LAGERID and a
    ''' different new one, storing the results under separate table names.
    ''' </summary>
    Public Shared Function GetItDocUniverse(ds As ISHDataSource, Optional getJalvotiaIXSALORAusgabe As Boolean = False, Optional getJalvotiaIXRERIOAusgabe As Boolean = False) As DataSet
        Dim ret As New DataSet("ITDOC")
        Dim dt = GetItDocUniverseData(ds)
        ' A table is added only when it has rows; if dt is Nothing the comparison yields Nothing
        ' and is treated as False. Callers must therefore check whether a table name exists before
        ' reading it.
        If dt?.Rows.Count > 0 Then
            dt.TableName = ItDocUniTableNames.Komponenten
            ret.Tables.Add(dt)
        End If
        If getJalvotiaIXSALORAusgabe Then
            Dim JALVOTIA_IXSALOR As String = "6D48E29D-2824-4053-AC14-FADE92E063D4"
            Dim AuswahlDesAusgabeortes_Lager As String = "73AC4F1D-3044-4DFC-82DA-582E89704825"
            Dim dt2 = GetJALVOTIA_IXSALOR_Ausgabe(ds, AuswahlDesAusgabeortes_Lager, JALVOTIA_IXSALOR)
            If dt2?.Rows.Count > 0 Then
                dt2.TableName = ItDocUniTableNames.JALVOTIA_IXSALOR_Ausgabe
                ret.Tables.Add(dt2)
            End If
        End If
        If getJalvotiaIXRERIOAusgabe Then
            Dim JALVOTIA_IXRERIO As String = "1A75E68A-EA0A-4CC5-B906-F3B88E5185C6"
            Dim AuswahlDesAusgabeortes_Lager As String = "73AC4F1D-3044-4DFC-82DA-582E89704825"
            Dim dt2 = GetJALVOTIA_IXSALOR_Ausgabe(ds, AuswahlDesAusgabeortes_Lager, JALVOTIA_IXRERIO)
            If dt2?.Rows.Count > 0 Then
                dt2.TableName = ItDocUniTableNames.JALVOTIA_IXRERIO_Ausgabe
                ret.Tables.Add(dt2)
            End If
        End If
        ' The DataSet can come back with no tables when every query returns no rows.
        Return ret
    End Function

End Class
End Namespace
