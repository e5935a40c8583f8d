' Imports one inventory record from a DataRow into the database. The row's import-type column
' selects one of two paths: the INSERT path builds PIDX and OT_INVENTAR INSERT statements under a
' new GUID and HID, and the UPDATE path builds UPDATE statements for the existing record. Both
' paths share one parameter list. Blank values in the row are turned into DBNull, and date columns
' are parsed into typed values. A room assignment may be replaced from RKV_ID, and then both
' statements run in a single ExcecuteNonQuery call.
Imports System.Linq
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports TORRANOR.Framework.Services
Imports ISH.XMLStructure
Imports System.Collections.Generic
Imports TORRANOR.Framework.Core.ModuleLayers

Namespace ModuleLayers.ITDoc

Partial Public Class DBLayerITDoc
	Inherits Data


#Region "Inventar Import"
	''' <summary>
	''' Aufruf eines Inventar-Import
	''' INSERT und UPDATE unterscheiden
	''' </summary>
	Public Shared Sub ImportInventar(ds As ISHDataSource, dr As DataRow, userID As Integer, appSpace As ApplicationSpace)
		' uid is set only on the INSERT path. On UPDATE it stays Guid.Empty and is still bound as
		' @UID, which the UPDATE text does not reference.
		Dim uid As Guid = Guid.Empty
		Dim hid As String = ""
		Dim sql As String = ""

		'handelt es sich um einen Insert oder Update'
		If dr(ImportTypeColumn) = ImportTypeINSERT Then

			' The new GUID is written back into the row's UID column, so the caller's DataRow
			' carries the id of the created record.
			uid = Guid.NewGuid
			dr("UID") = uid.ToString
			' The GUID's dashes become colons, so the only dash added here is the separator after
			' ParentHID. For example, ParentHID "P" and GUID aaaaaaaa-bbbb-... give
			' "P-aaaaaaaa:bbbb:...". ParentHID is read before the blank-to-DBNull pass below, so a
			' blank parent yields a HID that starts with "-".
			hid = dr("ParentHID") & "-" & uid.ToString().Replace("-", ":")

			'PIDX'
			sql = "INSERT INTO @schema.PIDX (UID,HID,HID_TYPEID,STATE," &
				  "CHILDS,INTEND,NAME,COMMENT,SERIALNR,SERIALNR2," &
				  "CHUID,CHDAT,CRUID,CRDAT,TYPE_UID,REF_TEMPLATE_UID,AUSDAT)" & vbCrLf
			' HID_TYPEID, STATE, CHILDS and INTEND are fixed literals, and REF_TEMPLATE_UID is the
			' same literal for every inserted row. CHDAT and CRDAT come from the database server's
			' getdate(), not from the client clock.
			sql &= "VALUES (@UID,@HID,1,10,0,1,@NAME,@COMMENT,@SERIALNR,@SERIALNR2," &
				  "@CHUID,getdate(),@CRUID,getdate(),@TYPE_UID,'0B86EBE1-C86F-45DB-8247-5566B10248BF',@AUSDAT)" & vbCrLf & vbCrLf

			'OT_INVENTAR'
			sql &= "INSERT INTO @schema.[OT_INVENTAR] ([UID],[HID],[Anlagennummer],[Anlagenunternummer],[Kostenstelle],[Verantw_Kostenstelle],[Standort],[Anlagenklasse],[Aktivierungsdatum],[Zuweisungsdatum]," & vbCrLf
			' The column list must stay in the same order as the VALUES list below. Adding a
			' column means adding it at the same position in both lists and binding its parameter
			' further down.
			sql &= "[Inventarnummer], [Bezeichnung], [Bezeichnung2], [Seriennummer], [Anforderungsnummer], [Hierarchiebereich], [ORG], [AEND_AKOSTENSTELLE], [IXFMS_RKVID], [NICHT_GEFUNDEN], [Barcode], [ORGBEZ], [VONDAT], [Mac], [Typ], [Nummer], [Anlagenklasse_Unter]" & vbCrLf
			sql &= ",[LagerID],[LagerName],[Abteilung],[BANFB],[BANFE],[Ticketnummer],[Anwender_PNR],[AnschaffDatum],[Garantie],[G_frist_kurz],[Finanzierung],[AnschaffKosten],[Endegarantie],[Lieferdatum],[Ausgabedatum],[LieferantID],[AnsprechpID],[HerstellerID],[Hersansprech]" & vbCrLf
			sql &= ")" & vbCrLf
			sql &= "VALUES (@UID,@HID,@Anlagennummer,@Anlagenunternummer,@Kostenstelle,@Verantw_Kostenstelle,@Standort,@Anlagenklasse,@Aktivierungsdatum,@Zuweisungsdatum," & vbCrLf
			sql &= "@Inventarnummer, @Bezeichnung, @Bezeichnung2, @Seriennummer, @Anforderungsnummer, @Hierarchiebereich, @ORG, @AEND_AKOSTENSTELLE, @IXFMS_RKVID, @NICHT_GEFUNDEN, @Barcode, @ORGBEZ, @VONDAT, @Mac, @Typ, @Nummer, @Anlagenklasse_Unter" & vbCrLf & vbCrLf
			sql &= ",@LagerID,@LagerName,@Abteilung,@BANFB,@BANFE,@Ticketnummer,@Anwender_PNR,@AnschaffDatum,@Garantie,@G_frist_kurz,@Finanzierung,@AnschaffKosten,@Endegarantie,@Lieferdatum,@Ausgabedatum,@LieferantID,@AnsprechpID,@HerstellerID,@Hersansprech" & vbCrLf
			sql &= ")" & vbCrLf & vbCrLf

		ElseIf dr(ImportTypeColumn) = ImportTypeUPDATE Then

			' PIDX is updated before OT_INVENTAR within the same batch, and both are matched by
			' @HID.
			sql = "UPDATE @schema.PIDX" & vbCrLf
			sql &= "SET" & vbCrLf
			' PIDX NAME takes its value from the import's Bezeichnung column. Each optional
			' assignment ends with a comma because CHUID and CHDAT always follow, so the SET list
			' stays valid even when none of the optional columns exist.
			If dr.Table.Columns.Contains("Bezeichnung") Then sql &= "[NAME] = @NAME," & vbCrLf
			If dr.Table.Columns.Contains("COMMENT") Then sql &= "[COMMENT] = @COMMENT," & vbCrLf
			If dr.Table.Columns.Contains("SERIALNR") Then sql &= "[SERIALNR] = @SERIALNR," & vbCrLf
			If dr.Table.Columns.Contains("SERIALNR2") Then sql &= "[SERIALNR2] = @SERIALNR2," & vbCrLf
			sql &= "[CHUID] = @CHUID," & vbCrLf
			sql &= "[CHDAT] = GETDATE()" & vbCrLf
			sql &= "WHERE HID=@HID" & vbCrLf & vbCrLf


			sql &= "UPDATE @schema.[OT_INVENTAR]" + vbCrLf
			' Inventarnummer is written only when a source column exists; otherwise it keeps its
			' stored value. It also opens the SET list, so each optional assignment
			' below starts with a comma.
			If dr.Table.Columns.Contains("Inventarnummer") Then
				sql &= "SET [Inventarnummer] = @Inventarnummer" & vbCrLf
			Else
				sql &= "SET [Inventarnummer] = [Inventarnummer]" & vbCrLf
			End If
			' Only fields whose column exists in the import table are assigned; the others keep
			' their stored values. A column that exists but holds a blank value was turned into
			' DBNull further down, so it overwrites the stored value with NULL.
			If dr.Table.Columns.Contains("Anlagennummer") Then sql += "   ,[Anlagennummer] = @Anlagennummer" & vbCrLf
			If dr.Table.Columns.Contains("Anlagenunternummer") Then sql += "   ,[Anlagenunternummer] = @Anlagenunternummer" & vbCrLf
			If dr.Table.Columns.Contains("Kostenstelle") Then sql += "   ,[Kostenstelle] = @Kostenstelle" & vbCrLf
			If dr.Table.Columns.Contains("Verantw_Kostenstelle") Then sql += "   ,[Verantw_Kostenstelle] = @Verantw_Kostenstelle" & vbCrLf
			If dr.Table.Columns.Contains("Standort") Then sql += "   ,[Standort] = @Standort" & vbCrLf
			If dr.Table.Columns.Contains("Anlagenklasse") Then sql += "   ,[Anlagenklasse] = @Anlagenklasse" & vbCrLf
			If dr.Table.Columns.Contains("Aktivierungsdatum") Then sql += "   ,[Aktivierungsdatum] = @Aktivierungsdatum" & vbCrLf
			If dr.Table.Columns.Contains("Zuweisungsdatum") Then sql += "   ,[Zuweisungsdatum] = @Zuweisungsdatum" & vbCrLf
			If dr.Table.Columns.Contains("Bezeichnung") Then sql += "   ,[Bezeichnung] = @Bezeichnung" & vbCrLf
			If dr.Table.Columns.Contains("Bezeichnung2") Then sql += "   ,[Bezeichnung2] = @Bezeichnung2" & vbCrLf
			If dr.Table.Columns.Contains("Seriennummer") Then sql += "   ,[Seriennummer] = @Seriennummer" & vbCrLf
			If dr.Table.Columns.Contains("Anforderungsnummer") Then sql += "   ,[Anforderungsnummer] = @Anforderungsnummer" & vbCrLf
			If dr.Table.Columns.Contains("Hierarchiebereich") Then sql += "   ,[Hierarchiebereich] = @Hierarchiebereich" & vbCrLf
			If dr.Table.Columns.Contains("ORG") Then sql += "   ,[ORG] = @ORG" & vbCrLf
			If dr.Table.Columns.Contains("AEND_AKOSTENSTELLE") Then sql += "   ,[AEND_AKOSTENSTELLE] = @AEND_AKOSTENSTELLE" & vbCrLf
			If dr.Table.Columns.Contains("IXFMS_RKVID") Then sql += "   ,[IXFMS_RKVID] = @IXFMS_RKVID" & vbCrLf
			If dr.Table.Columns.Contains("NICHT_GEFUNDEN") Then sql += "   ,[NICHT_GEFUNDEN] = @NICHT_GEFUNDEN" & vbCrLf
			If dr.Table.Columns.Contains("Barcode") Then sql += "   ,[Barcode] = @Barcode" & vbCrLf
			If dr.Table.Columns.Contains("ORGBEZ") Then sql += "   ,[ORGBEZ] = @ORGBEZ" & vbCrLf
			If dr.Table.Columns.Contains("VONDAT") Then sql += "   ,[VONDAT] = @VONDAT" & vbCrLf
			If dr.Table.Columns.Contains("Mac") Then sql += "   ,[Mac] = @Mac" & vbCrLf
			If dr.Table.Columns.Contains("Typ") Then sql += "   ,[Typ] = @Typ" & vbCrLf
			If dr.Table.Columns.Contains("Nummer") Then sql += "   ,[Nummer] = @Nummer" & vbCrLf
			If dr.Table.Columns.Contains("Anlagenklasse_Unter") Then sql += "   ,[Anlagenklasse_Unter] = @Anlagenklasse_Unter" & vbCrLf
			If dr.Table.Columns.Contains("Abteilung") Then sql += "   ,[Abteilung] = @Abteilung" & vbCrLf
			If dr.Table.Columns.Contains("BANFB") Then sql += "   ,[BANFB] = @BANFB" & vbCrLf
			If dr.Table.Columns.Contains("BANFE") Then sql += "   ,[BANFE] = @BANFE" & vbCrLf
			If dr.Table.Columns.Contains("LagerID") Then sql += "   ,[LagerID] = @LagerID" & vbCrLf
			If dr.Table.Columns.Contains("LagerName") Then sql += "   ,[LagerName] = @LagerName" & vbCrLf
			If dr.Table.Columns.Contains("Ticketnummer") Then sql += "   ,[Ticketnummer] = @Ticketnummer" & vbCrLf
			If dr.Table.Columns.Contains("Anwender_PNR") Then sql += "   ,[Anwender_PNR] = @Anwender_PNR" & vbCrLf
			If dr.Table.Columns.Contains("AnschaffDatum") Then sql += "   ,[AnschaffDatum] = @AnschaffDatum" & vbCrLf
			If dr.Table.Columns.Contains("Garantie") Then sql += "   ,[Garantie] = @Garantie" & vbCrLf
			If dr.Table.Columns.Contains("G_frist_kurz") Then sql += "   ,[G_frist_kurz] = @G_frist_kurz" & vbCrLf
			If dr.Table.Columns.Contains("Finanzierung") Then sql += "   ,[Finanzierung] = @Finanzierung" & vbCrLf
			' The source column checked here is AnschaffungsKosten, while the target column and
			' parameter are AnschaffKosten. The binding for @AnschaffKosten reads the same source
			' column.
			If dr.Table.Columns.Contains("AnschaffungsKosten") Then sql += "   ,[AnschaffKosten] = @AnschaffKosten" & vbCrLf
			If dr.Table.Columns.Contains("Endegarantie") Then sql += "   ,[Endegarantie] = @Endegarantie" & vbCrLf
			If dr.Table.Columns.Contains("Lieferdatum") Then sql += "   ,[Lieferdatum] = @Lieferdatum" & vbCrLf
			If dr.Table.Columns.Contains("Ausgabedatum") Then sql += "   ,[Ausgabedatum] = @Ausgabedatum" & vbCrLf
			If dr.Table.Columns.Contains("LieferantID") Then sql += "   ,[LieferantID] = @LieferantID" & vbCrLf
			If dr.Table.Columns.Contains("AnsprechpID") Then sql += "   ,[AnsprechpID] = @AnsprechpID" & vbCrLf
			If dr.Table.Columns.Contains("HerstellerID") Then sql += "   ,[HerstellerID] = @HerstellerID" & vbCrLf
			If dr.Table.Columns.Contains("Hersansprech") Then sql += "   ,[Hersansprech] = @Hersansprech" & vbCrLf
			sql += "WHERE HID=@HID" & vbCrLf & vbCrLf

			' The HID comes from the row when it is present and non-empty. Otherwise the record is
			' found by the text of the Nummer column, not the Inventarnummer column.
			If dr.Table.Columns.Contains("HID") AndAlso dr("HID").ToString <> String.Empty Then
				hid = dr("HID").ToString
			Else
				Dim Inventarnummer As String = dr("Nummer").ToString
				hid = GetHIDFromInventarNummer(ds, Inventarnummer).ToString
				' The UID of the element found under that HID is written back into the row, so
				' after an UPDATE the caller's row holds the existing record's UID.
				dr("UID") = DataElements.SelectElement(ds, New HID(hid), "").GUID.ToString
			End If

		End If

		' All parameters are bound whether or not the chosen statement uses them. Some appear only
		' in the INSERT text, such as @UID, @CRUID, @TYPE_UID and AUSDAT.
		Dim params As New List(Of Common.DbParameter)
		params.Add(ds.GetNewParameter("@UID", uid))
		params.Add(ds.GetNewParameter("@HID", hid))
		' These four are read with ToString before the blank-to-DBNull pass below. So an existing
		' but empty Bezeichnung is sent as "" through @NAME, yet as NULL through @Bezeichnung. A
		' DBNull value also becomes "" here.
		params.Add(ds.GetNewParameter("@NAME", If(dr.Table.Columns.Contains("Bezeichnung"), dr("Bezeichnung").ToString, DBNull.Value)))
		params.Add(ds.GetNewParameter("@COMMENT", If(dr.Table.Columns.Contains("COMMENT"), dr("COMMENT").ToString, DBNull.Value)))
		params.Add(ds.GetNewParameter("@SERIALNR", If(dr.Table.Columns.Contains("SERIALNR"), dr("SERIALNR").ToString, DBNull.Value)))
		params.Add(ds.GetNewParameter("@SERIALNR2", If(dr.Table.Columns.Contains("SERIALNR2"), dr("SERIALNR2").ToString, DBNull.Value)))
		params.Add(ds.GetNewParameter("@CHUID", userID))
		params.Add(ds.GetNewParameter("@CRUID", userID))
		' TYPE_UID is read without a Contains check, so the import table must have that column, or
		' the DataRow indexer throws.
		params.Add(ds.GetNewParameter("@TYPE_UID", dr("TYPE_UID")))

		' Date columns are bound only through this list, as typed values, and never as raw text.
		' AUSDAT is used only by the PIDX INSERT.
		Dim dateColumns As New List(Of String) From {"VONDAT", "Zuweisungsdatum", "Aktivierungsdatum", "Lieferdatum", "Ausgabedatum", "Endegarantie", "AnschaffDatum", "AUSDAT"}
		Dim datumWerte = New Dictionary(Of String, DateTime?)
		Dim tmpDate As Date

		' Mutates the caller's DataRow: every value whose text is empty becomes DBNull. Everything
		' read after this point, including RKV_ID and the OT_INVENTAR fields, sees NULL instead of
		' "".
		For Each col As DataColumn In dr.Table.Columns
			'DBNull Setzung wenn Wert leer
			If dr(col).ToString = String.Empty Then
				dr(col) = DBNull.Value
			End If
		Next

		For Each dc In dateColumns

			tmpDate = New DateTime
			Dim tmpVal As New Nullable(Of DateTime)
			' The Contains check comes first, so date columns missing from the table are skipped
			' without touching the indexer. TryParse uses the current culture. Text it cannot
			' read, such as "unbekannt", or a value already turned into DBNull, leaves tmpVal
			' empty.
			If dr.Table.Columns.Contains(dc) AndAlso Date.TryParse(dr(dc).ToString, tmpDate) Then
				tmpVal = tmpDate
			End If
			' An unparsed or missing date is bound as DBNull. On UPDATE this writes NULL only when
			' the column exists, because absent date columns were left out of the SET list.
			params.Add(ds.GetNewParameter(dc, If(tmpVal.HasValue, tmpVal.GetValueOrDefault, DBNull.Value)))

		Next

		' Unlike the PIDX parameters above, these pass the row's raw objects, after the
		' blank-to-DBNull pass, so column types reach the provider unchanged.
		params.Add(ds.GetNewParameter("@Inventarnummer", If(dr.Table.Columns.Contains("Inventarnummer"), dr("Inventarnummer"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Anlagennummer", If(dr.Table.Columns.Contains("Anlagennummer"), dr("Anlagennummer"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Anlagenunternummer", If(dr.Table.Columns.Contains("Anlagenunternummer"), dr("Anlagenunternummer"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Kostenstelle", If(dr.Table.Columns.Contains("Kostenstelle"), dr("Kostenstelle"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Verantw_Kostenstelle", If(dr.Table.Columns.Contains("Verantw_Kostenstelle"), dr("Verantw_Kostenstelle"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Standort", If(dr.Table.Columns.Contains("Standort"), dr("Standort"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Anlagenklasse", If(dr.Table.Columns.Contains("Anlagenklasse"), dr("Anlagenklasse"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Bezeichnung", If(dr.Table.Columns.Contains("Bezeichnung"), dr("Bezeichnung"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Bezeichnung2", If(dr.Table.Columns.Contains("Bezeichnung2"), dr("Bezeichnung2"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Seriennummer", If(dr.Table.Columns.Contains("Seriennummer"), dr("Seriennummer"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Anforderungsnummer", If(dr.Table.Columns.Contains("Anforderungsnummer"), dr("Anforderungsnummer"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Hierarchiebereich", If(dr.Table.Columns.Contains("Hierarchiebereich"), dr("Hierarchiebereich"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@ORG", If(dr.Table.Columns.Contains("ORG"), dr("ORG"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@AEND_AKOSTENSTELLE", If(dr.Table.Columns.Contains("AEND_AKOSTENSTELLE"), dr("AEND_AKOSTENSTELLE"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@IXFMS_RKVID", If(dr.Table.Columns.Contains("IXFMS_RKVID"), dr("IXFMS_RKVID"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@NICHT_GEFUNDEN", If(dr.Table.Columns.Contains("NICHT_GEFUNDEN"), dr("NICHT_GEFUNDEN"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Barcode", If(dr.Table.Columns.Contains("Barcode"), dr("Barcode"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@ORGBEZ", If(dr.Table.Columns.Contains("ORGBEZ"), dr("ORGBEZ"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Mac", If(dr.Table.Columns.Contains("Mac"), dr("Mac"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Typ", If(dr.Table.Columns.Contains("Typ"), dr("Typ"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Nummer", If(dr.Table.Columns.Contains("Nummer"), dr("Nummer"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Anlagenklasse_Unter", If(dr.Table.Columns.Contains("Anlagenklasse_Unter"), dr("Anlagenklasse_Unter"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@LagerID", If(dr.Table.Columns.Contains("LagerID"), dr("LagerID"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@LagerName", If(dr.Table.Columns.Contains("LagerName"), dr("LagerName"), DBNull.Value)))
		' RKV_ID is bound but named in neither statement; its value drives the room assignment
		' below.
		params.Add(ds.GetNewParameter("@RKV_ID", If(dr.Table.Columns.Contains("RKV_ID"), dr("RKV_ID"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Abteilung", If(dr.Table.Columns.Contains("Abteilung"), dr("Abteilung"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@BANFB", If(dr.Table.Columns.Contains("BANFB"), dr("BANFB"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@BANFE", If(dr.Table.Columns.Contains("BANFE"), dr("BANFE"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Ticketnummer", If(dr.Table.Columns.Contains("Ticketnummer"), dr("Ticketnummer"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Anwender_PNR", If(dr.Table.Columns.Contains("Anwender_PNR"), dr("Anwender_PNR"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Garantie", If(dr.Table.Columns.Contains("Garantie"), dr("Garantie"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@G_frist_kurz", If(dr.Table.Columns.Contains("G_frist_kurz"), dr("G_frist_kurz"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Finanzierung", If(dr.Table.Columns.Contains("Finanzierung"), dr("Finanzierung"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@AnschaffKosten", If(dr.Table.Columns.Contains("AnschaffungsKosten"), dr("AnschaffungsKosten"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@LieferantID", If(dr.Table.Columns.Contains("LieferantID"), dr("LieferantID"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@AnsprechpID", If(dr.Table.Columns.Contains("AnsprechpID"), dr("AnsprechpID"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@HerstellerID", If(dr.Table.Columns.Contains("HerstellerID"), dr("HerstellerID"), DBNull.Value)))
		params.Add(ds.GetNewParameter("@Hersansprech", If(dr.Table.Columns.Contains("Hersansprech"), dr("Hersansprech"), DBNull.Value)))

		' Blank RKV_ID values were already turned into DBNull, so the IsDBNull check covers them,
		' and the constant RKV_IDNichtVorhanden is skipped as well.
		If dr.Table.Columns.Contains("RKV_ID") AndAlso
		   Not IsDBNull(dr("RKV_ID")) AndAlso
		dr("RKV_ID").ToString <> RKV_IDNichtVorhanden Then
			' The assignment of this kind for hid is deleted before the new one is inserted, so
			' re-importing replaces it rather than adding a second one. This happens before the
			' statement below runs, so on INSERT the assignment is written before the PIDX row for
			' hid exists.
			DataElements.DeleteAssignByHID(ds, FixedGUIDs.INV_RaumzuweisungAssignUID, hid, appSpace)
			DataElements.InsertAssign(userID, ds, FixedGUIDs.INV_RaumzuweisungAssignUID, hid, CStr(dr("RKV_ID")), Nothing, Nothing)
		End If

		' The PIDX and OT_INVENTAR statements of the chosen branch are sent together, PIDX first,
		' in one call with the full parameter array.
		ds.ExcecuteNonQuery(PrepareSql(sql), params.ToArray)

	End Sub

#End Region

End Class
End Namespace
