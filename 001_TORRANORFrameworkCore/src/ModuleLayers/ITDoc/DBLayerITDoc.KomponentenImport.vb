' Imports one DataRow describing an IT component into the database, either creating the component
' or updating it, depending on the row's import-type column. A single shared method builds the SQL
' text column by column, turns empty cells into DBNull, parses the date columns, binds one
' parameter per placeholder and runs the batch. It then reconciles data keyed by the component's
' HID: a location assignment from RKV_ID, maintenance instances from Wartungslevel and document
' assignments from Vertragsnummer. A newly inserted component then takes missing values and a
' template reference from a matching record whose HID contains "Standardgeraete". The caller's
' DataRow is changed along the way (its UID and its empty cells), so its original contents are not
' kept.
Imports System.Data.Common
Imports ISH.XMLStructure
Imports ISH.Models
Imports ISH.Versioning
Imports ISH.ChangeManagement

Namespace ModuleLayers.ITDoc
    Partial Public Class DBLayerITDoc
        Inherits Data

#Region "Komponenten Bereich Import"

        ''' <summary>
        ''' Handles exactly one row per call. The columns of the row's table decide what gets
        ''' written, because every optional SET clause and parameter is guarded by Columns.Contains.
        ''' ds creates parameters and runs statements. UserID is stamped into CHUID/CRUID,
        ''' assignments and maintenance instances. appSpace is only passed on when the old location
        ''' assignment is deleted. The import-type column must hold the INSERT or the UPDATE
        ''' constant; with any other value no SQL text is built and HID stays empty for every later
        ''' step.
        ''' </summary>
        Public Shared Sub Import(ByVal ds As ISHDataSource, ByVal dr As DataRow, ByVal UserID As Integer, appSpace As ApplicationSpace)
            ' Stays at its default (Guid.Empty) on the update path. @UID is still bound there, but
            ' only the insert branch and the final template step use it.
            Dim NewUID As Guid = Nothing
            Dim HID As String = ""
            Dim SQLCommand As String = ""

            Dim lNewParameterList As List(Of DbParameter)

            ' Insert branch: a new identity and HID are created here, and both statements are
            ' built with a fixed column list.
            If dr(ImportTypeColumn) = ImportTypeINSERT Then
                ' The new GUID becomes the component's UID and is written back into the row, where
                ' the caller can read it after the call.
                NewUID = Guid.NewGuid
                dr("UID") = NewUID.ToString()
                ' The child HID is the parent HID, one "-", then the GUID with its own dashes
                ' turned into colons. Example: ParentHID "P" and GUID
                ' aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee give
                ' "P-aaaaaaaa:bbbb:cccc:dddd:eeeeeeeeeeee", so the only dash added is the
                ' separator.
                HID = dr("ParentHID") & "-" & NewUID.ToString().Replace("-", ":")

                ' The PIDX row gets fixed literal values for HID_TYPEID, STATE, CHILDS and INTEND.
                ' Both timestamps come from the database's getdate(), and CHUID and CRUID both
                ' receive UserID.
                SQLCommand = "INSERT INTO @schema.PIDX (UID,HID,HID_TYPEID,STATE,CHILDS,INTEND,NAME,COMMENT,SERIALNR,SERIALNR2,CHUID,CHDAT,CRUID,CRDAT,TYPE_UID)" & vbCrLf
                SQLCommand &= "VALUES (@UID,@HID,1,10,0,2,@NAME,@COMMENT,@SERIALNR,@SERIALNR2,@CHUID,getdate(),@CRUID,getdate(),@TYPE_UID)" & vbCrLf & vbCrLf
                ' The second insert shares UID and HID with the PIDX row; the later fill-up join
                ' (kom.UID = pidx.UID) relies on this. kom_bezeichnung is filled from @NAME, i.e.
                ' the Bezeichnung cell, and Anwender_PNR from @Anwender. Every column is always
                ' listed, so one missing from the import table is inserted as NULL through its
                ' DBNull parameter.
                SQLCommand &= "INSERT INTO @schema.[OT_IT_KOMPONENTE] ([UID],[HID],[kom_komponente],[kom_bezeichnung],[kom_lieferant],[kom_konfiguration],[kom_anw_initialen],[kom_asd],[kom_ask],[kom_ansprechp],[kom_hersteller],[kom_hersansprech]," & vbCrLf
                SQLCommand &= "[kom_garantie],[kom_finanzierung],[kom_installation],[kom_kostenstelle],[kom_endegarantie],[kom_g_frist_kurz],[Abteilung],[IPAdresse],[Telefonnummer],[Pidnummer],[Inventarnummer]," & vbCrLf
                SQLCommand &= "[MAC],[Switch],[Switchport],[Outlet],[Doseneinsatz],[Netzwerkname],[Sttzpunkt],[Zoll],[Aufloesung],[HZ],[Punktabstand],[TCO],[Reaktionszeit],[Kontrastrate],[Stromverbrauch],[DruckerTyp],[SeitenProMinute],[Speicher]," & vbCrLf
                SQLCommand &= "[GedruckteSeiten],[CPU],[Taktrate],[RAM],[Festplatte],[CDROM],[ZipLaufwerk],[Grafikkarte],[Netzwerkkarte],[Seilschloss],[Senderart],[HD],[SimNummer],[TabletIMEI],[LagerID],[LagerName],[Lieferdatum],[Anwender_PNR],[Model],[BANFB],[BANFE],[Ticketnummer],[Ausgabedatum])" & vbCrLf
                SQLCommand &= "VALUES (@UID,@HID,@kom_komponente,@NAME,@kom_lieferant,@kom_konfiguration,@kom_anw_initialen,@kom_asd,@kom_ask,@kom_ansprechp,@kom_hersteller,@kom_hersansprech," & vbCrLf
                SQLCommand &= "@kom_garantie,@kom_finanzierung,@kom_installation,@kom_kostenstelle,@kom_endegarantie,@kom_g_frist_kurz,@Abteilung,@IPAdresse,@Telefonnummer,@Pidnummer,@Inventarnummer," & vbCrLf
                SQLCommand &= "@MAC,@Switch,@Switchport,@Outlet,@Doseneinsatz,@Netzwerkname,@Sttzpunkt,@Zoll,@Aufloesung,@HZ,@Punktabstand,@TCO,@Reaktionszeit,@Kontrastrate,@Stromverbrauch,@DruckerTyp,@SeitenProMinute,@Speicher," & vbCrLf
                SQLCommand &= "@GedruckteSeiten,@CPU,@Taktrate,@RAM,@Festplatte,@CDROM,@ZipLaufwerk,@Grafikkarte,@Netzwerkkarte,@Seilschloss,@Senderart,@HD,@SimNummer,@TabletIMEI,@LagerID,@LagerName,@Lieferdatum,@Anwender,@Model,@BANFB,@BANFE,@Ticketnummer,@ausgabedatum)" & vbCrLf & vbCrLf
            ElseIf dr(ImportTypeColumn) = ImportTypeUPDATE Then

                ' Update branch: only columns present in the import table are written, so absent
                ' cells keep their stored values. Present but empty cells become NULL or an empty
                ' string, depending on whether their parameter is built before or after the
                ' normalisation loop further down.
                SQLCommand = "UPDATE @schema.PIDX" & vbCrLf
                SQLCommand &= "SET" & vbCrLf

                ' NAME is fed by the Bezeichnung cell. Each optional assignment ends with a comma,
                ' which works only because the CHUID and CHDAT lines always follow and the CHDAT
                ' line has no trailing comma.
                If dr.Table.Columns.Contains("Bezeichnung") Then
                    SQLCommand &= "[NAME] = @NAME," & vbCrLf
                End If
                If dr.Table.Columns.Contains("COMMENT") Then
                    SQLCommand &= "[COMMENT] = @COMMENT," & vbCrLf
                End If
                If dr.Table.Columns.Contains("SERIALNR") Then
                    SQLCommand &= "[SERIALNR] = @SERIALNR," & vbCrLf
                End If
                If dr.Table.Columns.Contains("SERIALNR2") Then
                    SQLCommand &= "[SERIALNR2] = @SERIALNR2," & vbCrLf
                End If

                ' The change user and change time are updated on every import, even when no
                ' optional PIDX column is present.
                SQLCommand &= "[CHUID] = @CHUID," & vbCrLf
                SQLCommand &= "[CHDAT] = GETDATE()" & vbCrLf

                ' The statement filters by @HID, whose value is worked out only after the text is
                ' finished; binding happens later, so building the text first works.
                SQLCommand &= "WHERE HID=@HID" & vbCrLf & vbCrLf


                ' The second statement updates the component table for the same HID within the
                ' same batch.
                SQLCommand &= "UPDATE @schema.[OT_IT_KOMPONENTE]" & vbCrLf
                ' kom_komponente is always assigned, which gives the SET list a fixed first entry
                ' so every optional line can start with a leading comma. As a result, an update
                ' row without a Nummer column, or with Nummer "leer" in any letter case, sets
                ' kom_komponente to NULL.
                SQLCommand &= "SET [kom_komponente] = @kom_komponente" & vbCrLf

                If dr.Table.Columns.Contains("kom_lieferant") Then
                    SQLCommand &= "   ,[kom_lieferant] = @kom_lieferant" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_konfiguration") Then
                    SQLCommand &= "   ,[kom_konfiguration] = @kom_konfiguration" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_anw_initialen") Then
                    SQLCommand &= "   ,[kom_anw_initialen] = @kom_anw_initialen" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_asd") Then
                    SQLCommand &= "   ,[kom_asd] = @kom_asd" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_ask") Then
                    SQLCommand &= "   ,[kom_ask] = @kom_ask" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_ansprechp") Then
                    SQLCommand &= "   ,[kom_ansprechp] = @kom_ansprechp" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_hersteller") Then
                    SQLCommand &= "   ,[kom_hersteller] = @kom_hersteller" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_hersansprech") Then
                    SQLCommand &= "   ,[kom_hersansprech] = @kom_hersansprech" & vbCrLf
                End If

                If dr.Table.Columns.Contains("kom_garantie") Then
                    SQLCommand &= "   ,[kom_garantie] = @kom_garantie" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_finanzierung") Then
                    SQLCommand &= "   ,[kom_finanzierung] = @kom_finanzierung" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_installation") Then
                    SQLCommand &= "   ,[kom_installation] = @kom_installation" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_kostenstelle") Then
                    SQLCommand &= "   ,[kom_kostenstelle] = @kom_kostenstelle" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_endegarantie") Then
                    SQLCommand &= "   ,[kom_endegarantie] = @kom_endegarantie" & vbCrLf
                End If
                If dr.Table.Columns.Contains("kom_g_frist_kurz") Then
                    SQLCommand &= "   ,[kom_g_frist_kurz] = @kom_g_frist_kurz" & vbCrLf
                End If

                If dr.Table.Columns.Contains("Abteilung") Then
                    SQLCommand &= "   ,[Abteilung] = @Abteilung" & vbCrLf
                End If
                If dr.Table.Columns.Contains("IPAdresse") Then
                    SQLCommand &= "   ,[IPAdresse] = @IPAdresse" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Telefonnummer") Then
                    SQLCommand &= "   ,[Telefonnummer] = @Telefonnummer" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Pidnummer") Then
                    SQLCommand &= "   ,[Pidnummer] = @Pidnummer" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Inventarnummer") Then
                    SQLCommand &= "   ,[Inventarnummer] = @Inventarnummer" & vbCrLf
                End If

                If dr.Table.Columns.Contains("MAC") Then
                    SQLCommand &= "   ,[MAC] = @MAC" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Switch") Then
                    SQLCommand &= "   ,[Switch] = @Switch" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Switchport") Then
                    SQLCommand &= "   ,[Switchport] = @Switchport" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Outlet") Then
                    SQLCommand &= "   ,[Outlet] = @Outlet" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Doseneinsatz") Then
                    SQLCommand &= "   ,[Doseneinsatz] = @Doseneinsatz" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Netzwerkname") Then
                    SQLCommand &= "   ,[Netzwerkname] = @Netzwerkname" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Sttzpunkt") Then
                    SQLCommand &= "   ,[Sttzpunkt] = @Sttzpunkt" & vbCrLf
                End If

                If dr.Table.Columns.Contains("Zoll") Then
                    SQLCommand &= "   ,[Zoll] = @Zoll" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Aufloesung") Then
                    SQLCommand &= "   ,[Aufloesung] = @Aufloesung" & vbCrLf
                End If
                If dr.Table.Columns.Contains("HZ") Then
                    SQLCommand &= "   ,[HZ] = @HZ" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Punktabstand") Then
                    SQLCommand &= "   ,[Punktabstand] = @Punktabstand" & vbCrLf
                End If
                If dr.Table.Columns.Contains("TCO") Then
                    SQLCommand &= "   ,[TCO] = @TCO" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Reaktionszeit") Then
                    SQLCommand &= "   ,[Reaktionszeit] = @Reaktionszeit" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Kontrastrate") Then
                    SQLCommand &= "   ,[Kontrastrate] = @Kontrastrate" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Stromverbrauch") Then
                    SQLCommand &= "   ,[Stromverbrauch] = @Stromverbrauch" & vbCrLf
                End If

                If dr.Table.Columns.Contains("DruckerTyp") Then
                    SQLCommand &= "   ,[DruckerTyp] = @DruckerTyp" & vbCrLf
                End If
                If dr.Table.Columns.Contains("SeitenProMinute") Then
                    SQLCommand &= "   ,[SeitenProMinute] = @SeitenProMinute" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Speicher") Then
                    SQLCommand &= "   ,[Speicher] = @Speicher" & vbCrLf
                End If
                If dr.Table.Columns.Contains("GedruckteSeiten") Then
                    SQLCommand &= "   ,[GedruckteSeiten] = @GedruckteSeiten" & vbCrLf
                End If

                If dr.Table.Columns.Contains("CPU") Then
                    SQLCommand &= "   ,[CPU] = @CPU" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Taktrate") Then
                    SQLCommand &= "   ,[Taktrate] = @Taktrate" & vbCrLf
                End If
                If dr.Table.Columns.Contains("RAM") Then
                    SQLCommand &= "   ,[RAM] = @RAM" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Festplatte") Then
                    SQLCommand &= "   ,[Festplatte] = @Festplatte" & vbCrLf
                End If

                If dr.Table.Columns.Contains("CDROM") Then
                    SQLCommand &= "   ,[CDROM] = @CDROM" & vbCrLf
                End If
                If dr.Table.Columns.Contains("ZipLaufwerk") Then
                    SQLCommand &= "   ,[ZipLaufwerk] = @ZipLaufwerk" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Grafikkarte") Then
                    SQLCommand &= "   ,[Grafikkarte] = @Grafikkarte" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Netzwerkkarte") Then
                    SQLCommand &= "   ,[Netzwerkkarte] = @Netzwerkkarte" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Seilschloss") Then
                    SQLCommand &= "   ,[Seilschloss] = @Seilschloss" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Senderart") Then
                    SQLCommand &= "   ,[Senderart] = @Senderart" & vbCrLf
                End If
                If dr.Table.Columns.Contains("HD") Then
                    SQLCommand &= "   ,[HD] = @HD" & vbCrLf
                End If
                If dr.Table.Columns.Contains("SimNummer") Then
                    SQLCommand &= "   ,[SimNummer] = @SimNummer" & vbCrLf
                End If
                If dr.Table.Columns.Contains("TabletIMEI") Then
                    SQLCommand &= "   ,[TabletIMEI] = @TabletIMEI" & vbCrLf
                End If

                If dr.Table.Columns.Contains("LagerID") Then
                    SQLCommand &= "   ,[LagerID] = @LagerID" & vbCrLf
                End If
                If dr.Table.Columns.Contains("LagerName") Then
                    SQLCommand &= "   ,[LagerName] = @LagerName" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Lieferdatum") Then
                    SQLCommand &= "   ,[Lieferdatum] = @Lieferdatum" & vbCrLf
                End If
                ' As in the insert, the Anwender_PNR column is bound through the differently named
                ' @Anwender parameter.
                If dr.Table.Columns.Contains("Anwender_PNR") Then
                    SQLCommand &= "   ,[Anwender_PNR] = @Anwender" & vbCrLf
                End If

                If dr.Table.Columns.Contains("Model") Then
                    SQLCommand &= "   ,[Model] = @Model" & vbCrLf
                End If

                If dr.Table.Columns.Contains("BANFB") Then
                    SQLCommand &= "   ,[BANFB] = @BANFB" & vbCrLf
                End If
                If dr.Table.Columns.Contains("BANFE") Then
                    SQLCommand &= "   ,[BANFE] = @BANFE" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Ticketnummer") Then
                    SQLCommand &= "   ,[Ticketnummer] = @Ticketnummer" & vbCrLf
                End If
                If dr.Table.Columns.Contains("Ausgabedatum") Then
                    SQLCommand &= "   ,[Ausgabedatum] = @Ausgabedatum" & vbCrLf
                End If

                ' Both update statements use the same HID filter. The affected-row count is not
                ' checked here, so a HID that matches no record produces no change and no signal.
                SQLCommand &= "WHERE HID=@HID" & vbCrLf & vbCrLf

                ' A non-empty HID cell is used as given; otherwise the component is found through
                ' its Nummer. This has to happen before the parameters are created, because @HID
                ' and all later reconciliation steps read the HID variable.
                If dr.Table.Columns.Contains("HID") AndAlso dr("HID").ToString() <> String.Empty Then
                    HID = dr("HID").ToString()
                Else
                    ' A Nummer column is needed whenever HID is missing or empty. The element
                    ' found for that HID supplies the GUID written into the row's UID, just as the
                    ' insert branch stores its new GUID.
                    Dim lKomponentenNummer = dr("Nummer").ToString()
                    HID = GetHIDFromKomponentenNummer(ds, lKomponentenNummer).ToString()
                    dr("UID") = DataElements.SelectElement(ds, New HID(HID), "").GUID.ToString()
                End If

            End If

            ' One parameter list serves both branches, so it holds every placeholder either branch
            ' may need. Parameters a given statement does not reference, such as @CRUID and
            ' @TYPE_UID on update, are bound anyway.
            lNewParameterList = New List(Of DbParameter)

            lNewParameterList.Add(ds.GetNewParameter("@UID", NewUID))
            lNewParameterList.Add(ds.GetNewParameter("@HID", HID))

            ' These four parameters are built before the empty-to-DBNull loop, so a present but
            ' empty cell is passed as an empty string, not NULL. Only a missing column gives NULL
            ' here.
            lNewParameterList.Add(ds.GetNewParameter("@NAME", If(Not dr.Table.Columns.Contains("Bezeichnung"), DBNull.Value, dr("Bezeichnung").ToString())))
            lNewParameterList.Add(ds.GetNewParameter("@COMMENT", If(Not dr.Table.Columns.Contains("COMMENT"), DBNull.Value, dr("COMMENT").ToString())))
            lNewParameterList.Add(ds.GetNewParameter("@SERIALNR", If(Not dr.Table.Columns.Contains("SERIALNR"), DBNull.Value, dr("SERIALNR").ToString())))
            lNewParameterList.Add(ds.GetNewParameter("@SERIALNR2", If(Not dr.Table.Columns.Contains("SERIALNR2"), DBNull.Value, dr("SERIALNR2").ToString())))
            ' The same user id serves as change user and creator; on update only CHUID is
            ' referenced.
            lNewParameterList.Add(ds.GetNewParameter("@CHUID", UserID))
            lNewParameterList.Add(ds.GetNewParameter("@CRUID", UserID))
            ' TYPE_UID is read without a Contains check, so every row needs that column. It is
            ' also converted to a Guid later to select maintenance data when Wartungslevel exists.
            lNewParameterList.Add(ds.GetNewParameter("@TYPE_UID", dr("TYPE_UID")))

            ' Aus Grunden von Import als nicht EditUser Paramater leere Werte zu Null casten.
            Dim tmpKom_asd As Nullable(Of Date) = Nothing
            ' Each date stays Nothing unless its column exists and its text parses with
            ' Date.TryParse under the current culture; the parameter is then DBNull. For example,
            ' a cell holding "n/a" sends NULL instead of that text.
            Dim tmpKom_installation As Nullable(Of Date) = Nothing
            Dim tmpLieferdatum As Nullable(Of Date) = Nothing
            Dim tmpKom_endegarantie As Nullable(Of Date) = Nothing

            Dim tmpAusgabedatum As Nullable(Of Date) = Nothing

            ' Every cell whose text is empty becomes DBNull, which changes the caller's row in
            ' place. Parameters built after this point therefore send NULL for empty cells.
            ' Because DBNull.ToString() is an empty string, the later ToString checks still see
            ' such cells as empty.
            For Each lDColumn As DataColumn In dr.Table.Columns
                If dr(lDColumn).ToString() = String.Empty Then
                    dr(lDColumn) = DBNull.Value
                End If
            Next

            ' TryParse on the empty text of a DBNull cell fails, so a cell cleared above also
            ' yields NULL.
            If dr.Table.Columns.Contains("kom_asd") Then
                Dim lKomAsd As Date
                If Date.TryParse(dr("kom_asd").ToString(), lKomAsd) Then
                    tmpKom_asd = lKomAsd
                End If
            End If

            If dr.Table.Columns.Contains("kom_installation") Then
                Dim lKomInstallation As Date
                If Date.TryParse(dr("kom_installation").ToString(), lKomInstallation) Then
                    tmpKom_installation = lKomInstallation
                End If
            End If

            If dr.Table.Columns.Contains("Lieferdatum") Then
                Dim lLieferdatum As Date
                If Date.TryParse(dr("Lieferdatum").ToString(), lLieferdatum) Then
                    tmpLieferdatum = lLieferdatum
                End If
            End If

            If dr.Table.Columns.Contains("kom_endegarantie") Then
                Dim lKomEndeGarantie As Date
                If Date.TryParse(dr("kom_endegarantie").ToString(), lKomEndeGarantie) Then
                    tmpKom_endegarantie = lKomEndeGarantie
                End If
            End If

            If dr.Table.Columns.Contains("Ausgabedatum") Then
                Dim lAusgabedatum As Date
                If Date.TryParse(dr("Ausgabedatum").ToString(), lAusgabedatum) Then
                    tmpAusgabedatum = lAusgabedatum
                End If
            End If

            ' Nummer is written unless it reads "leer" after lower-casing, so "LEER" or "Leer"
            ' also send NULL, as does a missing column.
            lNewParameterList.Add(ds.GetNewParameter("@kom_komponente", If(dr.Table.Columns.Contains("Nummer") AndAlso (dr("Nummer").ToString().ToLower() <> "leer"), dr("Nummer"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_lieferant", If(dr.Table.Columns.Contains("kom_lieferant"), dr("kom_lieferant"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_konfiguration", If(dr.Table.Columns.Contains("kom_konfiguration"), dr("kom_konfiguration"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_anw_initialen", If(dr.Table.Columns.Contains("kom_anw_initialen"), dr("kom_anw_initialen"), DBNull.Value)))
            ' The date placeholders always take the parsed nullable values, never the raw cell
            ' text.
            lNewParameterList.Add(ds.GetNewParameter("@kom_asd", If(tmpKom_asd.HasValue, tmpKom_asd, DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_ask", If(dr.Table.Columns.Contains("kom_ask"), dr("kom_ask"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_ansprechp", If(dr.Table.Columns.Contains("kom_ansprechp"), dr("kom_ansprechp"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_hersteller", If(dr.Table.Columns.Contains("kom_hersteller"), dr("kom_hersteller"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_hersansprech", If(dr.Table.Columns.Contains("kom_hersansprech"), dr("kom_hersansprech"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_garantie", If(dr.Table.Columns.Contains("kom_garantie"), dr("kom_garantie"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_finanzierung", If(dr.Table.Columns.Contains("kom_finanzierung"), dr("kom_finanzierung"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_installation", If(tmpKom_installation.HasValue, tmpKom_installation, DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_kostenstelle", If(dr.Table.Columns.Contains("kom_kostenstelle"), dr("kom_kostenstelle"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_endegarantie", If(tmpKom_endegarantie.HasValue, tmpKom_endegarantie, DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@kom_g_frist_kurz", If(dr.Table.Columns.Contains("kom_g_frist_kurz"), dr("kom_g_frist_kurz"), DBNull.Value)))

            lNewParameterList.Add(ds.GetNewParameter("@Abteilung", If(dr.Table.Columns.Contains("Abteilung"), dr("Abteilung"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@IPAdresse", If(dr.Table.Columns.Contains("IPAdresse"), dr("IPAdresse"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Telefonnummer", If(dr.Table.Columns.Contains("Telefonnummer"), dr("Telefonnummer"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Pidnummer", If(dr.Table.Columns.Contains("Pidnummer"), dr("Pidnummer"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Inventarnummer", If(dr.Table.Columns.Contains("Inventarnummer"), dr("Inventarnummer"), DBNull.Value)))

            lNewParameterList.Add(ds.GetNewParameter("@MAC", If(dr.Table.Columns.Contains("MAC"), dr("MAC"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Switch", If(dr.Table.Columns.Contains("Switch"), dr("Switch"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Switchport", If(dr.Table.Columns.Contains("Switchport"), dr("Switchport"), DBNull.Value)))
            ' Unlike its neighbours, Outlet is converted with ToString after the normalisation
            ' loop, so an empty or DBNull cell is bound as an empty string rather than NULL.
            lNewParameterList.Add(ds.GetNewParameter("@Outlet", If(Not dr.Table.Columns.Contains("Outlet"), DBNull.Value, dr("Outlet").ToString())))
            lNewParameterList.Add(ds.GetNewParameter("@Doseneinsatz", If(dr.Table.Columns.Contains("Doseneinsatz"), dr("Doseneinsatz"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Netzwerkname", If(dr.Table.Columns.Contains("Netzwerkname"), dr("Netzwerkname"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Sttzpunkt", If(dr.Table.Columns.Contains("Sttzpunkt"), dr("Sttzpunkt"), DBNull.Value)))

            lNewParameterList.Add(ds.GetNewParameter("@Zoll", If(dr.Table.Columns.Contains("Zoll"), dr("Zoll"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Aufloesung", If(dr.Table.Columns.Contains("Aufloesung"), dr("Aufloesung"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@HZ", If(dr.Table.Columns.Contains("HZ"), dr("HZ"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Punktabstand", If(dr.Table.Columns.Contains("Punktabstand"), dr("Punktabstand"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@TCO", If(dr.Table.Columns.Contains("TCO"), dr("TCO"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Reaktionszeit", If(dr.Table.Columns.Contains("Reaktionszeit"), dr("Reaktionszeit"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Kontrastrate", If(dr.Table.Columns.Contains("Kontrastrate"), dr("Kontrastrate"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Stromverbrauch", If(dr.Table.Columns.Contains("Stromverbrauch"), dr("Stromverbrauch"), DBNull.Value)))

            lNewParameterList.Add(ds.GetNewParameter("@DruckerTyp", If(dr.Table.Columns.Contains("DruckerTyp"), dr("DruckerTyp"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@SeitenProMinute", If(dr.Table.Columns.Contains("SeitenProMinute"), dr("SeitenProMinute"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Speicher", If(dr.Table.Columns.Contains("Speicher"), dr("Speicher"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@GedruckteSeiten", If(dr.Table.Columns.Contains("GedruckteSeiten"), dr("GedruckteSeiten"), DBNull.Value)))

            lNewParameterList.Add(ds.GetNewParameter("@CPU", If(dr.Table.Columns.Contains("CPU"), dr("CPU"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Taktrate", If(dr.Table.Columns.Contains("Taktrate"), dr("Taktrate"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@RAM", If(dr.Table.Columns.Contains("RAM"), dr("RAM"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Festplatte", If(dr.Table.Columns.Contains("Festplatte"), dr("Festplatte"), DBNull.Value)))

            lNewParameterList.Add(ds.GetNewParameter("@CDROM", If(dr.Table.Columns.Contains("CDROM"), dr("CDROM"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@ZipLaufwerk", If(dr.Table.Columns.Contains("ZipLaufwerk"), dr("ZipLaufwerk"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Grafikkarte", If(dr.Table.Columns.Contains("Grafikkarte"), dr("Grafikkarte"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Netzwerkkarte", If(dr.Table.Columns.Contains("Netzwerkkarte"), dr("Netzwerkkarte"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Seilschloss", If(dr.Table.Columns.Contains("Seilschloss"), dr("Seilschloss"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Senderart", If(dr.Table.Columns.Contains("Senderart"), dr("Senderart"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@HD", If(dr.Table.Columns.Contains("HD"), dr("HD"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@SimNummer", If(dr.Table.Columns.Contains("SimNummer"), dr("SimNummer"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@TabletIMEI", If(dr.Table.Columns.Contains("TabletIMEI"), dr("TabletIMEI"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Lieferdatum", If(tmpLieferdatum.HasValue, tmpLieferdatum, DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Ausgabedatum", If(tmpAusgabedatum.HasValue, tmpAusgabedatum, DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Anwender", If(dr.Table.Columns.Contains("Anwender_PNR"), dr("Anwender_PNR"), DBNull.Value)))

            lNewParameterList.Add(ds.GetNewParameter("@Model", If(dr.Table.Columns.Contains("Model"), dr("Model"), DBNull.Value)))

            lNewParameterList.Add(ds.GetNewParameter("@BANFB", If(dr.Table.Columns.Contains("BANFB"), dr("BANFB"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@BANFE", If(dr.Table.Columns.Contains("BANFE"), dr("BANFE"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@Ticketnummer", If(dr.Table.Columns.Contains("Ticketnummer"), dr("Ticketnummer"), DBNull.Value)))

            lNewParameterList.Add(ds.GetNewParameter("@LagerID", If(dr.Table.Columns.Contains("LagerID"), dr("LagerID"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@LagerName", If(dr.Table.Columns.Contains("LagerName"), dr("LagerName"), DBNull.Value)))
            lNewParameterList.Add(ds.GetNewParameter("@RKV_ID", If(dr.Table.Columns.Contains("RKV_ID"), dr("RKV_ID"), DBNull.Value)))
            ' One call runs both statements of the chosen branch. It comes before the insert-only
            ' fill-up step, whose joins need the rows created here.
            ds.ExcecuteNonQuery(PrepareSql(SQLCommand), lNewParameterList.ToArray())

            ' The location is reassigned only when RKV_ID is present and its text differs from
            ' RKV_IDNichtVorhanden. An emptied cell reads as an empty string in this comparison.
            If dr.Table.Columns.Contains("RKV_ID") AndAlso (dr("RKV_ID").ToString() <> RKV_IDNichtVorhanden) Then
                ' Existing assignments of this type for the HID are removed before the new one is
                ' inserted, so the new assignment is added to a cleared set.
                DataElements.DeleteAssignByHID(ds, FixedGUIDs.QuadrigaStandortAssignType, HID, appSpace)
                DataElements.InsertAssign(UserID, ds, FixedGUIDs.QuadrigaStandortAssignType, HID, CStr(dr("RKV_ID")), Nothing, Nothing)
            End If

            Dim tmpInstanceTable As DataTable

            ' Maintenance reconciliation runs only when the import table has a Wartungslevel
            ' column. A row whose cell was empty, and is now DBNull, takes the abort branch.
            If dr.Table.Columns.Contains("Wartungslevel") Then
                ' The list is selected for the row's TYPE_UID and the resolved HID. Each returned
                ' row supplies NUMBER, INS_STATE, INS_ID and ASSIGN_UID, as read below.
                tmpInstanceTable = WI.DBLayerWI.SelectMaintainList(ds, New Guid(dr("TYPE_UID").ToString()), HID, False, False, False, False, False)

                If (dr("Wartungslevel").ToString() = String.Empty) Then
                    'close Instances
                    For Each iRow As DataRow In tmpInstanceTable.Rows
                        ' Only rows with a maintenance number and a non-null state qualify, and of
                        ' those only instances in the Opened state are aborted. Because AndAlso
                        ' short-circuits, a DBNull state is never compared.
                        If (iRow("NUMBER").ToString() <> String.Empty AndAlso Not IsDBNull(iRow("INS_STATE"))) Then
                            If iRow("INS_STATE") = WI.MTStates.Opened Then
                                WI.DBLayerWI.AbortMaintainInstance(ds, CType(iRow("INS_ID"), Integer))
                            End If
                        End If
                    Next
                Else
                    ' The cell is read as alternating number;date tokens, lower-cased so numbers
                    ' match regardless of case, e.g. "W1;d1;W2;d2" gives {"w1","d1","w2","d2"}.
                    ' Empty entries from doubled or trailing semicolons are dropped, which shifts
                    ' the pairing of every token after them.
                    Dim NewLevelNumbers() As String = dr("Wartungslevel").ToString().ToLower().Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    For Each iRow As DataRow In tmpInstanceTable.Rows
                        Dim strNumber As String
                        strNumber = iRow("NUMBER").ToString().ToLower()
                        If (strNumber <> String.Empty) Then
                            ' Contains checks all tokens, dates included. The stepped loop below
                            ' then accepts only matches at even positions, which are the number
                            ' slots.
                            If (NewLevelNumbers.Contains(strNumber)) Then
                                ' The loop stops at Length - 2 in steps of 2, so a trailing number
                                ' with no date is ignored: with 5 tokens only indices 0 and 2 are
                                ' visited.
                                For lIndex As Integer = 0 To NewLevelNumbers.Length - 2 Step 2
                                    If (NewLevelNumbers(lIndex) = strNumber) Then
                                        Dim lDate As Nullable(Of Date) = Nothing
                                        Dim tmpNewDate As Date
                                        ' A date that does not parse skips this pair entirely, and
                                        ' nothing is closed or inserted for it.
                                        If Date.TryParse(NewLevelNumbers(lIndex + 1), tmpNewDate) Then
                                            lDate = tmpNewDate
                                        End If
                                        ' With a valid date, an opened instance is closed, passing
                                        ' Now and the parsed date. Otherwise a new instance is
                                        ' inserted for the row's ASSIGN_UID with the literal
                                        ' "MAN", using the parsed date and a second date 14 days
                                        ' earlier, e.g. D and D minus 14 days.
                                        If lDate.HasValue Then
                                            If (Not IsDBNull(iRow("INS_STATE")) AndAlso iRow("INS_STATE") = WI.MTStates.Opened) Then
                                                ' The DBNull test comes first under AndAlso, so a
                                                ' row without an instance state falls through to the
                                                ' insert.
                                                WI.DBLayerWI.CloseMaintainInstance(ds, CInt(iRow("INS_ID")), True, True, Now(), lDate, UserID, False)
                                            Else
                                                ' insert the instance
                                                WI.DBLayerWI.InsertMaintainInstance(ds, CType(iRow("ASSIGN_UID"), Guid), HID, Nothing, lDate.Value, lDate.Value.AddDays(-14), String.Empty, String.Empty, String.Empty, 0, "MAN", CStr(0), UserID)
                                            End If
                                        End If

                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If

            ' Document reconciliation runs only for tables with a Vertragsnummer column. Because
            ' the cell was normalised, an empty cell yields no numbers, and every currently
            ' assigned document is then unassigned below.
            If dr.Table.Columns.Contains("Vertragsnummer") Then
                ' Maps each assigned document id to its number. The ids are what the delete call
                ' needs; the numbers are compared with the cell tokens.
                Dim assignedDocs As Dictionary(Of Integer, String) = ISH.BLL.FMProzessDokumente.GetAssignedPMDocFromHID(ds, HID)
                ' Numbers are lower-cased and split on ";" with empty entries dropped, e.g.
                ' "A1;;B2" gives {"a1","b2"}.
                Dim DocNumbers() As String = dr("Vertragsnummer").ToString().ToLower().Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

                ' Assignprozess löscht keine Dokument Assignments wenn die Eigenschaft leer ist.
                ' Bestehende Ausgabe Assignments Löschen wenn diese nicht in neuer Eigenschaft Wert vorhanden sind.
                For Each item As Integer In assignedDocs.Keys
                    ' Membership is an exact string match against the lower-cased tokens. Only
                    ' deletions happen in this loop; the dictionary itself is not modified while
                    ' its keys are enumerated.
                    If Not DocNumbers.Contains(assignedDocs(item)) Then
                        ISH.BLL.FMProzessDokumente.DeletePMDocToHIDAssign(ds, item, HID)
                    End If
                Next

                ' Assignprozess assigned nur die Dokumente die laut Datenbank nicht Assigned sind.
                ' Aktuell über die Nummer:Ausgabe assigned aber in der DB gibt es aber nur die Untersschiedung über das Searchkey.
                ' Es wird das neueste Searchkey genommen für Assign. Daher ist auch normalerweise nur das neues Doku assigned
                For Each DocNumber As String In DocNumbers
                    ' Uses the same exact match against the dictionary's values, so only numbers
                    ' not already assigned are looked up and assigned.
                    If Not assignedDocs.ContainsValue(DocNumber) Then
                        ' LOWER(NUMMER) is compared with the lower-cased token, and MAX(ID)
                        ' reduces several documents with the same number to a single id before the
                        ' CInt conversion.
                        Dim sk = CInt(ds.GetValue("SELECT MAX(ID) FROM T_PM_DOC WHERE LOWER(NUMMER) = @nr", ds.GetNewParameter("@nr", DocNumber)))
                        ISH.BLL.FMProzessDokumente.AssignPMDocToHID(ds, sk, HID, Nothing)
                    End If
                Next
            End If

            ' Runs only for inserts, after the main insert has executed, because the following
            ' statements locate the new record through @uid.
            If dr(ImportTypeColumn) = ImportTypeINSERT Then
                '-----------------------------------
                ' copy missing information from standard devices
                SQLCommand = ""

                ' Each target column keeps its imported value and takes the standard device's
                ' value only where the import left NULL: ISNULL(kom.x, komst.x) with kom.x NULL
                ' and komst.x 'abc' gives 'abc'. Columns not listed, such as Abteilung, IPAdresse
                ' or Ausgabedatum, are never filled this way.
                SQLCommand &= "update kom set" & vbCrLf

                SQLCommand &= " kom.[kom_lieferant] = ISNULL(kom.[kom_lieferant],komst.[kom_lieferant])" & vbCrLf
                SQLCommand &= ",kom.[kom_konfiguration] = ISNULL(kom.[kom_konfiguration],komst.[kom_konfiguration])" & vbCrLf
                SQLCommand &= ",kom.[kom_anw_initialen] = ISNULL(kom.[kom_anw_initialen],komst.[kom_anw_initialen])" & vbCrLf
                SQLCommand &= ",kom.[kom_asd] = ISNULL(kom.[kom_asd],komst.[kom_asd])" & vbCrLf
                SQLCommand &= ",kom.[kom_ask] = ISNULL(kom.[kom_ask],komst.[kom_ask])" & vbCrLf
                SQLCommand &= ",kom.[kom_ansprechp] = ISNULL(kom.[kom_ansprechp],komst.[kom_ansprechp])" & vbCrLf
                SQLCommand &= ",kom.[kom_hersteller] = ISNULL(kom.[kom_hersteller],komst.[kom_hersteller])" & vbCrLf
                SQLCommand &= ",kom.[kom_hersansprech] = ISNULL(kom.[kom_hersansprech],komst.[kom_hersansprech])" & vbCrLf
                SQLCommand &= ",kom.[kom_garantie] = ISNULL(kom.[kom_garantie],komst.[kom_garantie])" & vbCrLf
                SQLCommand &= ",kom.[kom_finanzierung] = ISNULL(kom.[kom_finanzierung],komst.[kom_finanzierung])" & vbCrLf
                SQLCommand &= ",kom.[kom_installation] = ISNULL(kom.[kom_installation],komst.[kom_installation])" & vbCrLf
                SQLCommand &= ",kom.[kom_kostenstelle] = ISNULL(kom.[kom_kostenstelle],komst.[kom_kostenstelle])" & vbCrLf
                SQLCommand &= ",kom.[kom_endegarantie] = ISNULL(kom.[kom_endegarantie],komst.[kom_endegarantie])" & vbCrLf
                ' kom_parent is filled from the standard device even though the import itself
                ' never writes it.
                SQLCommand &= ",kom.[kom_parent] = ISNULL(kom.[kom_parent],komst.[kom_parent])" & vbCrLf
                SQLCommand &= ",kom.[kom_g_frist_kurz] = ISNULL(kom.[kom_g_frist_kurz],komst.[kom_g_frist_kurz])" & vbCrLf

                SQLCommand &= ",kom.[Zoll] = ISNULL(kom.[Zoll],komst.[Zoll])" & vbCrLf
                SQLCommand &= ",kom.[Aufloesung] = ISNULL(kom.[Aufloesung],komst.[Aufloesung])" & vbCrLf
                SQLCommand &= ",kom.[HZ] = ISNULL(kom.[HZ],komst.[HZ])" & vbCrLf
                SQLCommand &= ",kom.[Punktabstand] = ISNULL(kom.[Punktabstand],komst.[Punktabstand])" & vbCrLf
                SQLCommand &= ",kom.[TCO] = ISNULL(kom.[TCO],komst.[TCO])" & vbCrLf
                SQLCommand &= ",kom.[Reaktionszeit] = ISNULL(kom.[Reaktionszeit],komst.[Reaktionszeit])" & vbCrLf
                SQLCommand &= ",kom.[Kontrastrate] = ISNULL(kom.[Kontrastrate],komst.[Kontrastrate])" & vbCrLf
                SQLCommand &= ",kom.[Stromverbrauch] = ISNULL(kom.[Stromverbrauch],komst.[Stromverbrauch])" & vbCrLf
                SQLCommand &= ",kom.[DruckerTyp] = ISNULL(kom.[DruckerTyp],komst.[DruckerTyp])" & vbCrLf
                SQLCommand &= ",kom.[SeitenProMinute] = ISNULL(kom.[SeitenProMinute],komst.[SeitenProMinute])" & vbCrLf
                SQLCommand &= ",kom.[Speicher] = ISNULL(kom.[Speicher],komst.[Speicher])" & vbCrLf
                SQLCommand &= ",kom.[GedruckteSeiten] = ISNULL(kom.[GedruckteSeiten],komst.[GedruckteSeiten])" & vbCrLf
                SQLCommand &= ",kom.[CPU] = ISNULL(kom.[CPU],komst.[CPU])" & vbCrLf
                SQLCommand &= ",kom.[Taktrate] = ISNULL(kom.[Taktrate],komst.[Taktrate])" & vbCrLf
                SQLCommand &= ",kom.[RAM] = ISNULL(kom.[RAM],komst.[RAM])" & vbCrLf
                SQLCommand &= ",kom.[Festplatte] = ISNULL(kom.[Festplatte],komst.[Festplatte])" & vbCrLf
                SQLCommand &= ",kom.[CDROM] = ISNULL(kom.[CDROM],komst.[CDROM])" & vbCrLf
                SQLCommand &= ",kom.[ZipLaufwerk] = ISNULL(kom.[ZipLaufwerk],komst.[ZipLaufwerk])" & vbCrLf
                SQLCommand &= ",kom.[Grafikkarte] = ISNULL(kom.[Grafikkarte],komst.[Grafikkarte])" & vbCrLf
                SQLCommand &= ",kom.[Netzwerkkarte] = ISNULL(kom.[Netzwerkkarte],komst.[Netzwerkkarte])" & vbCrLf
                SQLCommand &= ",kom.[Seilschloss] = ISNULL(kom.[Seilschloss],komst.[Seilschloss])" & vbCrLf
                SQLCommand &= ",kom.[Senderart] = ISNULL(kom.[Senderart],komst.[Senderart])" & vbCrLf
                SQLCommand &= ",kom.[HD] = ISNULL(kom.[HD],komst.[HD])" & vbCrLf
                SQLCommand &= ",kom.[Lieferdatum] = ISNULL(kom.[Lieferdatum],komst.[Lieferdatum])" & vbCrLf


                ' The update targets the alias kom, so only the new component's row changes; komst
                ' is only read.
                SQLCommand &= "from @schema.OT_IT_KOMPONENTE as kom" & vbCrLf
                SQLCommand &= "inner join @schema.PIDX as pidx on kom.UID = pidx.UID" & vbCrLf
                ' The standard device is found by an equal PIDX NAME and a HID containing
                ' "Standardgeraete". If no such record exists, the joins return no row and nothing
                ' changes. If several match, the statement does not determine which one supplies
                ' the values.
                SQLCommand &= "inner join @schema.PIDX as pidxst on pidx.NAME = pidxst.NAME and pidxst.HID like '%Standardgeraete%'" & vbCrLf
                SQLCommand &= "inner join @schema.OT_IT_KOMPONENTE as komst on pidxst.UID = komst.UID" & vbCrLf
                ' @uid is the single parameter bound for this batch, set to NewUID.
                SQLCommand &= "where kom.UID = @uid" & vbCrLf & vbCrLf

                'erst Pidx up
                SQLCommand &= "UPDATE pidx set pidx.REF_TEMPLATE_UID = pidxst.UID, pidx.comment = ISNULL(pidx.comment, pidxst.comment)" & vbCrLf
                ' The first template step links the record to the name-matched standard device and
                ' copies its comment only where COMMENT is NULL. An empty COMMENT cell was bound
                ' as an empty string earlier, so it is not replaced.
                SQLCommand &= "from @schema.PIDX as pidx" & vbCrLf
                SQLCommand &= "inner join @schema.PIDX as pidxst on pidx.NAME = pidxst.NAME and pidxst.HID like '%Standardgeraete%'" & vbCrLf
                SQLCommand &= "where pidx.UID = @uid" & vbCrLf & vbCrLf

                'templates kopieren (pro Klasse ein template kopieren)
                SQLCommand &= "UPDATE pidx set pidx.REF_TEMPLATE_UID = pidxst.UID" & vbCrLf
                SQLCommand &= "from @schema.PIDX as pidx" & vbCrLf
                ' The second template step falls back to a standard device with the same TYPE_UID.
                SQLCommand &= "inner join @schema.PIDX as pidxst on pidx.TYPE_UID = pidxst.TYPE_UID and pidxst.HID like '%Standardgeraete%'" & vbCrLf
                ' The NULL condition makes a name match from the previous statement take priority,
                ' so the order of these two statements matters.
                SQLCommand &= "where pidx.UID = @uid and pidx.REF_TEMPLATE_UID is NULL" & vbCrLf & vbCrLf

                ' All three statements run in one call, with NewUID bound as @uid.
                ds.ExcecuteNonQuery(PrepareSql(SQLCommand), New DbParameter() {ds.GetNewParameter("@uid", NewUID)})
            End If ' If dr(ImportTypeColumn) = ImportTypeINSERT Then
        End Sub

#End Region

    End Class

End Namespace
