Imports TORRANOR.Framework.Core.Services
Imports ISH.BLL
Imports ISH.XMLStructure
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection.Emit
Imports System.Windows.Interop.ComponentDispatcher
Imports System.Windows.Forms.ListView


Public Class DataDocuments
    Inherits Data

    Public Const SysTagPic1 As String = "Vorschaubild 1;"
    Public Const SysTagPic2 As String = "Vorschaubild 2;"
    Public Const SysTagPic3 As String = "Vorschaubild 3;"
    Public Const SysTagPic4 As String = "Vorschaubild 4;"
    Public Const SysTagPicX As String = "Vorschaubild x;"

    ''' <summary>
    ''' Holt die Dokumente für das angegebene Objekt und den Pfad in den sich die Dokumente in der Datei befinden(Pfad=Wohl Dokumenten-Hauptverzeichnis;Kunden-Unterverzeichnis).
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <param name="HID">KundenID (ist der Ordnername im DocListen Verzeichnis)</param>
    ''' <param name="rootPath">Das Dokumenten - Hauptverzeichnis</param>
    Public Shared Function SelectDocuments(ds As ISHDataSource, HID As String, rootPath As String) As DataTable
        Return SelectDocuments(ds, HID, -1, -1, rootPath, Nothing, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Holt die Dokumente für das angegebene Objekt und den Pfad in den sich die Dokumente in der Datei befinden(Pfad=Wohl Dokumenten-Hauptverzeichnis;Kunden-Unterverzeichnis).
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <param name="HID">KundenID (ist der Ordnername im DocListen Verzeichnis)</param>
    ''' <param name="rootPath">Das Dokumenten - Hauptverzeichnis</param>
    ''' <param name="LZDate">Datetime Stichtag unter welchem die Dokumente am LZDate gültig sind (nach ablauf sind sie in der Datenbank nicht mehr enhalten)</param>
    Public Shared Function SelectDocuments(ds As ISHDataSource, HID As String, rootPath As String, LZDate As DateTime?) As DataTable
        Return SelectDocuments(ds, HID, -1, -1, rootPath, LZDate, String.Empty, String.Empty)
    End Function


    Public Shared Function SelectDocuments(ds As ISHDataSource, HID As String, CategoryId As Int32, rootPath As String) As DataTable
        Return SelectDocuments(ds, HID, CategoryId, -1, rootPath, Nothing, String.Empty, String.Empty)
    End Function

    Public Shared Function SelectDocuments(ds As ISHDataSource, HID As String, CategoryId As Int32, rootPath As String, LZDate As DateTime?) As DataTable
        Return SelectDocuments(ds, HID, CategoryId, -1, rootPath, LZDate, String.Empty, String.Empty)
    End Function

    Public Shared Function SelectDocuments(ds As ISHDataSource, HID As String, CategoryId As Int32, WordId As Int32, rootPath As String) As DataTable
        Return SelectDocuments(ds, HID, CategoryId, WordId, rootPath, Nothing, String.Empty, String.Empty)
    End Function
    Public Shared Function SelectDocuments(ds As ISHDataSource, HID As String, CategoryId As Int32, WordId As Int32, rootPath As String, SubKeyType As String, SubKeyValuesSQLIN As String) As DataTable
        Return SelectDocuments(ds, HID, CategoryId, WordId, rootPath, Nothing, SubKeyType, SubKeyValuesSQLIN)
    End Function
    ''' <summary>
    ''' Holt die Dokumente für das angegebene Objekt und den Pfad in den sich die Dokumente in der Datei befinden(Pfad=Wohl Dokumenten-Hauptverzeichnis;Kunden-Unterverzeichnis
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <param name="HID">KundenID (ist der Ordnername im DocListen Verzeichnis)</param>
    ''' <param name="CategoryId">System.Int32 (nur das angegebene Kategorie-Dokument abfragen)</param>
    ''' <param name="WordId">System.Int32 (nur das angegebene Wort- Dokument abfragen)</param>
    ''' <param name="rootPath">Das Dokumenten - Hauptverzeichnis</param>
    ''' <param name="LZDate">Datetime (Stichtag unter welchem die Dokumente am LZDate gültig sind (nach ablauf sind sie in der Datenbank nicht mehr enhalten)</param>
    ''' <param name="SubKeyType">String (KEY_TYPE der übergebenen SubKeyValuesSQLIN Tags wenn Dokumente angefragt werden sollen die einem anderen Objekt zugewiesen sind mit SubKeyValuesSQLIN)</param>
    ''' <param name="SubKeyValuesSQLIN">String SQL IN Tag (Beinhaltet die IDs von DokumentIDs) Die Dokumente von ixdocs mit den angegebenen KEY_TYPE/und KEY_Value Tags zugewiesen sind.)</param>
    Public Shared Function SelectDocuments(ds As ISHDataSource, HID As String, CategoryId As Int32, WordId As Int32, rootPath As String, LZDate As DateTime?, SubKeyType As String, SubKeyValuesSQLIN As String) As DataTable
        Return SelectDocuments(ds, HID, CategoryId, WordId, rootPath, LZDate, SubKeyType, SubKeyValuesSQLIN, False)
    End Function


    Public Shared Function SelectDocuments(ds As ISHDataSource, HID As String, CategoryId As Int32, WordId As Int32, rootPath As String, LZDate As DateTime?, SubKeyType As String, SubKeyValuesSQLIN As String, queryDocumentsFromSubElements As Boolean) As DataTable
        Return SelectDocuments(ds, HID, CategoryId, WordId, rootPath, LZDate, SubKeyType, SubKeyValuesSQLIN, queryDocumentsFromSubElements, Nothing, Nothing)
    End Function

    Public Shared Function SelectDocuments(ds As ISHDataSource, HID As String, CategoryId As Int32, WordId As Int32, rootPath As String, LZDate As DateTime?, SubKeyType As String, SubKeyValuesSQLIN As String, queryDocumentsFromSubElements As Boolean, dateFrom As System.DateTime?, dateTo As System.DateTime?) As DataTable

        'Key Type und Key Values werden hier nur für abfragen von z.B. _ID oder ähnlichen zugewiesenen Dokumenten benötigt
        Dim DocumentKeyValue As String = String.Empty

        'Die Dokumente von ixdocs mit der KEY_ID die x zugewiesen sind.
        If SubKeyType <> String.Empty AndAlso SubKeyValuesSQLIN <> String.Empty AndAlso SubKeyValuesSQLIN.Length > 2 Then
            'Alle IDs aufsammeln
            DocumentKeyValue = SelectDocumentIDs(ds, SubKeyType, SubKeyValuesSQLIN)
        End If

        Dim dtDocs As DataTable = FMDocuments.SelectDocuments(ds, Documents.DocumentHelper.DocumentKeyType.Element, HID, CategoryId, WordId, LZDate, DocumentKeyValue, False, queryDocumentsFromSubElements, Nothing, dateFrom, dateTo, Documents.DocumentAssignType.All, HID, False)

        'Bereinigt die Zuweisungen um die Zuweisungen die an Objekte kommen die nicht eine Hauptzuweisung sind.
        If queryDocumentsFromSubElements = True Then
            For Each row As Object In dtDocs.Rows
                'Wenn die Objekt ID an der Zeile anders als die hauptobjekt id ist und die zuweisungsart element ist (also dieses 
                If row("HID") <> HID AndAlso row("Zuweisungsart").ToString.ToLower = "element" Then
                    row("Zuweisungsart") = "Unterelement"
                End If
            Next
        End If

        'Holt die vererbten Dokumente und ersetzt das _ID Modul Tag im jeweiligen Vererbungskategorie-Wort-Document mit der eigentlichen ID (kszv_id z.B. zu kundenid)
        Dim dtDocsInherited As DataTable = FMDocuments.SelectDocuments(ds, Documents.DocumentHelper.DocumentKeyType.Element, HID, CategoryId, WordId, LZDate, DocumentKeyValue, True, False, Nothing, dateFrom, dateTo, Documents.DocumentAssignType.All, HID, False)

        'Setzt die Beschriftung der Zuweisungsart auf vererbt
        For Each row As DataRow In dtDocsInherited.Rows
            row("Zuweisungsart") = "Vererbt"
        Next

        dtDocs.Merge(dtDocsInherited)

        For Each row As DataRow In dtDocs.Rows

            'PFad an vertauschen und danach wieder Dateiname an den Pfad rankleben:
            Dim name As String = row("Label").ToString & "." & row("Ext").ToString
            Dim Pfad As Object = row("Path")
            row("Path") = System.IO.Path.Combine(Pfad, name)

        Next

        Return dtDocs

    End Function

    Private Shared Function SelectDocumentIDs(ds As ISHDataSource, SubKeyType As String, SubKeyValuesSQLIN As String) As String

        Dim sql As String = "SELECT ID FROM ixDoc" & vbNewLine
        sql &= "WHERE KEY_TYPE=@keytype "
        sql &= "and KEY_VALUE in (" & SubKeyValuesSQLIN & ")"

        Dim dt As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@keytype", SubKeyType)})

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

            'Die ID nutzen um die zugewiesenen Dokumentenids von ixdoc zu bekommen.
            Dim inString As String = ""

            'Zusammensetzen der SQL-IN String einträge
            For Each row As DataRow In dt.Rows
                inString &= row("ID") & ","
            Next

            inString = inString.TrimEnd(",")
            Return inString

        Else

            Return "''"

        End If
    End Function


    Public Shared Function SelectATVDocuments(ds As ISHDataSource, HID As String, rootPath As String, dateFrom As System.DateTime?, dateTo As System.DateTime?) As DataTable

        'Abgeschlossene Aufträge ausschliessen
        'Und die Dokumente auf Basis der Zuweisungen als in der Vergangenheit betrachtene Zuweisungen bereinigen.

        If Not rootPath.EndsWith("\") Then
            rootPath = rootPath & "\"
        End If

        Dim sql As String = "SELECT ix.ID,ix.Name,ix.Label,ix.Tooltip,ix.Path,ix.Ext," & vbNewLine
        sql &= "ix.Type, ix.Words, ix.Categories, " & vbNewLine
        sql &= "ext.CategoryID,ext.WID,ext.Bezeichnung,ext.AZ,ext.Datum_Vertrag,ext.Datum_Beginn,ext.Datum_Ende,ext.Datum_Erinnerung," & vbNewLine
        sql &= "cat.Category,cat.CatDir,word.Word, 'Auftrag' as Zuweisungsart, 'Auftragsnummer: ' + atv.Auftragsnummer as Zuweisungstext,ix.RKV,ext.RKV_ID,ix.KEY_TYPE,ix.KEY_VALUE," & vbNewLine
        sql &= "ext.Schlagwoerter,ext.Schlagwoerter2,ext.FirmenID,atvz.HID" & vbNewLine
        sql &= "FROM ixDoc as ix" & vbNewLine
        sql &= "inner join T_DOC_EXT as ext on ix.id=ext.docid" & vbNewLine
        sql &= "inner join T_DOC_CAT as cat on ext.CategoryId=cat.CategoryId" & vbNewLine
        sql &= "inner join T_DOC_WORDTOCAT As word on ext.CategoryId=word.CategoryId and ext.wid=word.wid" & vbNewLine
        sql &= "inner join ATV_Auftrag as atv on ix.RKVID = atv.Auftragsnummer" & vbNewLine
        sql &= "inner join ATV_Auftrag_Zuw as atvz on atv.ID = atvz.auftragid" & vbNewLine
        sql &= "WHERE atvz.HID like @hid and atv.StatusNum not in (70,700,999)" & vbNewLine

        If dateFrom.HasValue Then
            sql &= "AND dbo.ToX14Date(ix.CRDAT) >= '" & FMCommon.ToX14DateNulled(dateFrom) & "'" & vbNewLine
        End If
        If dateTo.HasValue Then
            sql &= "AND dbo.ToX14Date(ix.CRDAT) <= '" & FMCommon.ToX8Date(dateTo) & "235959'" & vbNewLine
        End If


        Dim dt As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@hid", HID)})

        For Each row As DataRow In dt.Rows

            'PFad an vertauschen und danach wieder Dateiname an den Pfad rankleben:
            Dim name As String = row("Label").ToString & "." & row("Ext").ToString
            Dim Pfad As String = row("Path")
            row("Path") = System.IO.Path.Combine(Pfad, name)

        Next
        Return dt
    End Function


    Public Shared Function SelectCategories(ds As ISHDataSource) As DataTable
        Return ds.RunQuery("SELECT * FROM T_DOC_CAT order by Category")
    End Function
    Public Shared Function SelectWords(ds As ISHDataSource, CategoryId As Int32) As DataTable

        Return ds.RunQuery("SELECT * FROM T_DOC_WORDTOCAT WHERE CategoryId=" & CategoryId & " Order by Word")

    End Function


    Public Shared Function SelectCategoriesAndWords(ds As ISHDataSource) As DataTable

        Dim sql As String = "select cat.*,wtoc.wid,wtoc.Word,wtoc.Sortierung" & vbNewLine
        sql &= "from T_DOC_CAT as cat" & vbNewLine
        sql &= "left join T_DOC_WORDTOCAT as wtoc on wtoc.CategoryID = cat.CategoryID" & vbNewLine
        sql &= "where wtoc.wid is not null" & vbNewLine
        sql &= "order by cat.Category, wtoc.Word" & vbNewLine
        Return ds.RunQuery(sql)

    End Function

    ''' <summary>
    ''' Holt die verschiedenen Bildschlagworttagged Documente der verschiedenen Plätze. 
    ''' </summary>
    Public Shared Function SelectPreviewImages(ds As ISHDataSource, appSpace As ApplicationSpace, hid As String) As SortedDictionary(Of String, DataRow)

        ' LZ-Stichtag nicht mehr berücksichtigen --> NULL
        Dim dt As DataTable = SelectDocuments(ds, hid, appSpace.DocumentRootFolder)

        Dim bildDateien As New SortedDictionary(Of String, DataRow)

        Dim zeugs As Integer = 0
        For Each row In dt.Rows

            If row("Schlagwoerter").ToString.Contains(SysTagPic1) Then
                bildDateien.Add(SysTagPic1 & "_" & zeugs.ToString, row)
            ElseIf row("Schlagwoerter").ToString.Contains(SysTagPic2) Then
                bildDateien.Add(SysTagPic2 & "_" & zeugs.ToString, row)
            ElseIf row("Schlagwoerter").ToString.Contains(SysTagPic3) Then
                bildDateien.Add(SysTagPic3 & "_" & zeugs.ToString, row)
            ElseIf row("Schlagwoerter").ToString.Contains(SysTagPic4) Then
                bildDateien.Add(SysTagPic4 & "_" & zeugs.ToString, row)
            ElseIf row("Schlagwoerter").ToString.Contains(SysTagPicX) Then
                bildDateien.Add(SysTagPicX & "_" & zeugs.ToString, row)
            End If

            zeugs += 1
        Next

        Return bildDateien

    End Function

End Class
