' Stand-in for the host's master-data business layers (ISH.BLL.FMPerson, FMFirmen, FMKostenLayer, FMBelegungLayer,
' FMLiegenschaftsLayer, FMObjektLayer, FMRKVLayer): look-ups in the host tables of stubs/ISH/Schema/ISH.sql.
' Area ids (RKV ids) are "LLLLLL-OOO-GGG-RRR-...": property (6), building (10), floor (14), room.
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class FMPerson

        ''' <summary>The display names (IDENT) of personnel numbers given as "a;b;", joined by the separator.</summary>
        Public Shared Function PNRs2Names(ds As ISHDataSource, pnrs As String, separator As String) As String
            Return String.Join(separator, SplitPNRs(pnrs).Select(Function(p) FMCommon.GetIdentFromPNR(ds, p)).Where(Function(n) n <> ""))
        End Function

        ''' <summary>The client (MANDANT) of the first personnel number, or the empty string.</summary>
        Public Shared Function GetMandantName(ds As ISHDataSource, pnrs As String) As String
            Dim pnr = SplitPNRs(pnrs).FirstOrDefault
            Dim mandant = If(pnr Is Nothing, Nothing, ds.GetValue("SELECT MANDANT FROM T_FMS_PERSON WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr)))
            Return If(FMCommon.IsSomething(mandant), mandant.ToString, String.Empty)
        End Function

        ''' <summary>The name of a host user (T_FMS_USER), or the empty string.</summary>
        Public Shared Function GetUserPersonNameFromID(ds As ISHDataSource, userId As Integer) As String
            Dim name = ds.GetValue("SELECT NAME FROM T_FMS_USER WHERE ID=@id", ds.GetNewParameter("@id", userId))
            Return If(FMCommon.IsSomething(name), name.ToString, String.Empty)
        End Function

        ''' <summary>The next number of a cemetery person: the prefix and one more than the highest number behind it, in six digits.</summary>
        Public Shared Function GetBestattungNextPNR(ds As ISHDataSource, prefix As String) As String
            Dim numbers = ds.RunQuery("SELECT PNR FROM T_FMS_PERSON_BESTATTUNG WHERE PNR LIKE @prefix || '%'", ds.GetNewParameter("@prefix", prefix)).Rows.Cast(Of DataRow) _
                            .Select(Function(r) r("PNR").ToString.Substring(prefix.Length)).Where(Function(n) n <> "" AndAlso n.All(AddressOf Char.IsDigit)).Select(Function(n) CLng(n))
            Return prefix & (numbers.DefaultIfEmpty(0).Max + 1).ToString("000000")
        End Function

        ''' <summary>Stores a cemetery person: its details (OT_BEST_PERSONS) and PNR, FNAM, VNAM in the cemetery's person table.</summary>
        Public Shared Sub SaveBestattungPerson(ds As ISHDataSource, person As DataRow)
            SaveBestattungPersonDetails(ds, person)
            SavePersonRow(ds, "T_FMS_PERSON_BESTATTUNG", "PNR", person, "FNAM", "VNAM")
        End Sub

        ''' <summary>Stores a cemetery person in the host's person table too (IDENT is the composed NAME).</summary>
        Public Shared Sub SaveBestattungFMSPerson(ds As ISHDataSource, person As DataRow)
            SavePersonRow(ds, "T_FMS_PERSON", "PNR", person, "FNAM", "VNAM", "DVERNR", "IDENT")
        End Sub

        Public Shared Sub DeletePerson(ds As ISHDataSource, pnr As String)
            ds.ExcecuteNonQuery("DELETE FROM T_FMS_PERSON_BESTATTUNG WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr))
        End Sub

        Public Shared Sub DeleteBestattungFMSPerson(ds As ISHDataSource, pnr As String)
            ds.ExcecuteNonQuery("DELETE FROM T_FMS_PERSON WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr))
        End Sub

        ''' <summary>Updates the person's row of that key (PNR, UID), or inserts it; IDENT takes the row's NAME.</summary>
        Private Shared Sub SavePersonRow(ds As ISHDataSource, table As String, key As String, person As DataRow, ParamArray columns As String())
            Dim exists = CInt(ds.GetValue("SELECT COUNT(*) FROM " & table & " WHERE [" & key & "]=@key", ds.GetNewParameter("@key", person(key)))) > 0
            Dim manager As New InsertUpateManager(ds, table)
            For Each column In columns
                manager.AddDataParameter(column, person(If(column = "IDENT", "NAME", column)))
            Next
            manager.AddConditionalParameter(key, person(key), If(exists, InsertUpateManager.Mode.Update, InsertUpateManager.Mode.Insert))
            manager.PerformMode(If(exists, InsertUpateManager.Mode.Update, InsertUpateManager.Mode.Insert))
        End Sub

        Private Shared Function SplitPNRs(pnrs As String) As String()
            Return If(pnrs, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Trim).ToArray
        End Function

    End Class

    Public Class FMFirmen

        Public Shared Function SelectFirma(ds As ISHDataSource, id As Integer) As DataRow
            Return ds.RunQuery("SELECT * FROM T_FIRMENVERWALTUNG WHERE AUTOID=@id", ds.GetNewParameter("@id", id)).Rows.Cast(Of DataRow).FirstOrDefault
        End Function

        ''' <summary>The company of a person (T_FMS_PERSON.FIRMENID).</summary>
        Public Shared Function SelectFirmaByPNR(ds As ISHDataSource, pnr As String) As DataRow
            Return ds.RunQuery("SELECT f.* FROM T_FIRMENVERWALTUNG f INNER JOIN T_FMS_PERSON p ON p.FIRMENID=f.AUTOID WHERE p.PNR=@pnr", ds.GetNewParameter("@pnr", pnr.TrimEnd(";"c))).Rows.Cast(Of DataRow).FirstOrDefault
        End Function

        Public Shared Function GetAnsprechpartnerByAnsprechpartnerID(ds As ISHDataSource, id As Integer) As DataRow
            Return ds.RunQuery("SELECT * FROM T_FIRMENVERWALTUNG_ANSPRECHPARTNER WHERE AUTOID=@id", ds.GetNewParameter("@id", id)).Rows.Cast(Of DataRow).FirstOrDefault
        End Function

        ''' <summary>The companies (AUTOID, FIRMA) by name.</summary>
        Public Shared Function GetFirmenListSimple(ds As ISHDataSource) As DataTable
            Return ds.RunQuery("SELECT AUTOID, FIRMA FROM T_FIRMENVERWALTUNG ORDER BY FIRMA")
        End Function

        ''' <summary>Registers a company; answers its new AUTOID.</summary>
        Public Shared Function NewFirma(ds As ISHDataSource, firma As String, gewerk As String) As Integer
            ds.ExcecuteNonQuery("INSERT INTO T_FIRMENVERWALTUNG (FIRMA, GEWERK) VALUES (@firma, @gewerk)", ds.GetNewParameter("@firma", firma), ds.GetNewParameter("@gewerk", gewerk))
            Return CInt(ds.GetValue("SELECT MAX(AUTOID) FROM T_FIRMENVERWALTUNG"))
        End Function

    End Class

    Public Class FMKostenLayer

        ''' <summary>The cost centres of an organisation (all when it is empty), filtered by name when a filter is given.</summary>
        Public Shared Function SelectKostenstellenList(ds As ISHDataSource, security As Secure.Interface.ISecurityProvider, organisation As String, onlyActive As Boolean, filter As String) As DataTable
            Return ds.RunQuery("SELECT ID, NAME FROM T_KOSTEN WHERE (@org = '' OR ORGANISATION = @org) AND (@active = 0 OR AKTIV = 1) AND (@filter = '' OR NAME LIKE '%' || @filter || '%') ORDER BY NAME",
                               ds.GetNewParameter("@org", If(organisation, "")), ds.GetNewParameter("@active", onlyActive), ds.GetNewParameter("@filter", If(filter, "")))
        End Function

    End Class

    Public Class FMBelegungLayer

        ''' <summary>The room (RKV id) a person occupies, or Nothing.</summary>
        Public Shared Function GetUserBelegungRaum(ds As ISHDataSource, pnr As String) As String
            Dim rkvId = ds.GetValue("SELECT r.RKV_ID FROM T_FM_BELEGPERS p INNER JOIN T_FM_BELEGPERS_RAUM r ON r.RAUMNR=p.RAUMNR AND r.VERSION_ID=p.VERSION_ID WHERE p.PNR=@pnr", ds.GetNewParameter("@pnr", pnr))
            Return If(FMCommon.IsSomething(rkvId), rkvId.ToString, Nothing)
        End Function

        ''' <summary>The departments (ID, NAME_KURZ, NAME_LANG) that occupy an area.</summary>
        Public Shared Function GetAbteilungenByRKVId(ds As ISHDataSource, rkvId As String) As DataTable
            Return ds.RunQuery("SELECT DISTINCT b.ID, b.NAME_KURZ, b.NAME_LANG FROM T_FM_BELEGFLAECHE f INNER JOIN T_FM_BEREICH b ON b.ID=f.BER_ID WHERE f.RKV_ID=@rkvid", ds.GetNewParameter("@rkvid", rkvId))
        End Function

    End Class

    Public Class FMLiegenschaftsLayer

        ''' <summary>A property's name, with its id in front and its address behind when asked for.</summary>
        Public Shared Function GetLiegDaten(ds As ISHDataSource, liegId As String, withId As Boolean, withAddress As Boolean) As String
            Dim row = ds.RunQuery("SELECT * FROM T_LIEGENSCHAFT WHERE LIEGID=@id", ds.GetNewParameter("@id", liegId)).Rows.Cast(Of DataRow).FirstOrDefault
            If row Is Nothing Then Return String.Empty
            Return If(withId, liegId & " ", "") & row("WIRTSCHAFTSKOERPER").ToString & If(withAddress AndAlso FMCommon.IsSomething(row("ADRESSE")), ", " & row("ADRESSE").ToString, "")
        End Function

        ''' <summary>The property id of a property name, or the empty string.</summary>
        Public Shared Function GetLiegIDByName(ds As ISHDataSource, name As String) As String
            Dim id = ds.GetValue("SELECT LIEGID FROM T_LIEGENSCHAFT WHERE WIRTSCHAFTSKOERPER=@name", ds.GetNewParameter("@name", name))
            Return If(FMCommon.IsSomething(id), id.ToString, String.Empty)
        End Function

        ''' <summary>All properties (LIEGID, NAME) ordered by the given column.</summary>
        Public Shared Function GetAlleLiegenschaften(ds As ISHDataSource, orderBy As String) As DataTable
            Return ds.RunQuery("SELECT LIEGID, WIRTSCHAFTSKOERPER AS NAME FROM T_LIEGENSCHAFT ORDER BY " & If(orderBy = "NAME", "WIRTSCHAFTSKOERPER", "LIEGID"))
        End Function

        ''' <summary>The properties (Liegid, NAME) the user may see: all, or only those of the user's areas when restricted.</summary>
        Public Shared Function SelectLiegList(ds As ISHDataSource, restrictToUser As Boolean, security As Secure.Interface.ISecurityProvider) As DataTable
            Return ds.RunQuery("SELECT LIEGID AS Liegid, WIRTSCHAFTSKOERPER AS NAME FROM T_LIEGENSCHAFT WHERE @restrict = 0 OR LIEGID IN (SELECT substr(RKV_KEY, 1, 6) FROM T_FMS_USER_PROJECT WHERE USER_ID=@user) ORDER BY LIEGID",
                               ds.GetNewParameter("@restrict", restrictToUser), ds.GetNewParameter("@user", If(security?.CurrentUser?.ID, 0)))
        End Function

    End Class

    Public Class FMObjektLayer

        ''' <summary>The building id of a building name within a property, or the empty string.</summary>
        Public Shared Function GetObjIDByName(ds As ISHDataSource, name As String, liegId As String) As String
            Dim id = ds.GetValue("SELECT OBJID FROM T_OBJEKT WHERE BEZ=@name AND LIEGID=@lieg", ds.GetNewParameter("@name", name), ds.GetNewParameter("@lieg", liegId))
            Return If(FMCommon.IsSomething(id), id.ToString, String.Empty)
        End Function

        ''' <summary>A building's name ("LLLLLL-OOO"), with its id in front when asked for.</summary>
        Public Shared Function GetObjektDaten(ds As ISHDataSource, objektId As String, withId As Boolean) As String
            Dim name = ds.GetValue("SELECT BEZ FROM T_OBJEKT WHERE LIEGID=@lieg AND OBJID=@obj", ds.GetNewParameter("@lieg", objektId.Substring(0, 6)), ds.GetNewParameter("@obj", objektId.Substring(7)))
            Return If(withId, objektId & " ", "") & If(FMCommon.IsSomething(name), name.ToString, "")
        End Function

    End Class

    Public Class FMRKVLayer

        Public Shared Function GetGeschossName(ds As ISHDataSource, geschossId As String) As String
            Dim name = ds.GetValue("SELECT NAME FROM QRR_GESCHOSS WHERE RKV_ID=@id", ds.GetNewParameter("@id", geschossId))
            Return If(FMCommon.IsSomething(name), name.ToString, String.Empty)
        End Function

        ''' <summary>The area id of the room with that door number in a building ("LLLLLL-OOO"), or the empty string.</summary>
        Public Shared Function GetRoomRkvIDByTuerSNR(ds As ISHDataSource, tuerSNR As String, objektId As String) As String
            Dim id = ds.GetValue("SELECT RKV_ID FROM QRR_RAUM WHERE TUERSNR=@nr AND RKV_ID LIKE @obj || '-%'", ds.GetNewParameter("@nr", tuerSNR), ds.GetNewParameter("@obj", objektId))
            Return If(FMCommon.IsSomething(id), id.ToString, String.Empty)
        End Function

        ''' <summary>A room's use, with its door number in brackets when asked for; the default text when there is no such room.</summary>
        Public Shared Function GetRoomName(ds As ISHDataSource, rkvId As String, withNumber As Boolean, defaultText As String) As String
            Dim row = ds.RunQuery("SELECT NUTZUNG, TUERSNR FROM QRR_RAUM WHERE RKV_ID=@id", ds.GetNewParameter("@id", rkvId)).Rows.Cast(Of DataRow).FirstOrDefault
            If row Is Nothing Then Return defaultText
            Return row("NUTZUNG").ToString & If(withNumber, " (" & row("TUERSNR").ToString & ")", "")
        End Function

    End Class

End Namespace
