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

        Public Shared Function SplitPNRs(pnrs As String) As String()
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

        Public Shared Sub NewFirma(ds As ISHDataSource, firma As String, gewerk As String)
            ds.ExcecuteNonQuery("INSERT INTO T_FIRMENVERWALTUNG (FIRMA, GEWERK) VALUES (@firma, @gewerk)", ds.GetNewParameter("@firma", firma), ds.GetNewParameter("@gewerk", gewerk))
        End Sub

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

    End Class

    Public Class FMObjektLayer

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

        ''' <summary>A room's use, with its door number in brackets when asked for; the default text when there is no such room.</summary>
        Public Shared Function GetRoomName(ds As ISHDataSource, rkvId As String, withNumber As Boolean, defaultText As String) As String
            Dim row = ds.RunQuery("SELECT NUTZUNG, TUERSNR FROM QRR_RAUM WHERE RKV_ID=@id", ds.GetNewParameter("@id", rkvId)).Rows.Cast(Of DataRow).FirstOrDefault
            If row Is Nothing Then Return defaultText
            Return row("NUTZUNG").ToString & If(withNumber, " (" & row("TUERSNR").ToString & ")", "")
        End Function

    End Class

End Namespace
