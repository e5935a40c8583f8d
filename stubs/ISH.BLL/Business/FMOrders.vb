' Stand-in for the host's order, contract and report-layout layers (ISH.BLL.FMAuftragsverwaltung, FMProzessDokumente,
' FMThemenbericht) and its company converters: plain SQL on the host tables ATV_*, T_PM_DOC*, T_FM_THEMENBERICHT.
Imports System.Globalization
Imports ISH.XMLStructure

Namespace ISH.BLL

    ''' <summary>The host's orders (ATV_Auftrag), their positions and their assignments to elements (ATV_Auftrag_Zuw: HID, key, value).</summary>
    Public Class FMAuftragsverwaltung

        Public Shared Function GetKategorieName(ds As ISHDataSource, kategorieId As Object) As String
            Dim name = ds.GetValue("SELECT NAME FROM ATV_Kategorie WHERE ID=@id", ds.GetNewParameter("@id", kategorieId))
            Return If(FMCommon.IsSomething(name), name.ToString, String.Empty)
        End Function

        Public Shared Function GetParentKategorie(ds As ISHDataSource, kategorieId As Integer) As Integer
            Dim parent = ds.GetValue("SELECT PARENT_ID FROM ATV_Kategorie WHERE ID=@id", ds.GetNewParameter("@id", kategorieId))
            Return If(FMCommon.IsSomething(parent), CInt(parent), 0)
        End Function

        Public Shared Function GetBereich(ds As ISHDataSource, bereichId As Object) As DataTable
            Return ds.RunQuery("SELECT ID, NAME FROM ATV_Bereich WHERE ID=@id", ds.GetNewParameter("@id", bereichId))
        End Function

        Public Shared Function GetEinheiten(ds As ISHDataSource) As DataTable
            Return ds.RunQuery("SELECT ID, Einheit FROM ATV_Einheit ORDER BY Einheit")
        End Function

        Public Shared Function GetAuftragFromID(ds As ISHDataSource, id As Integer) As DataRowView
            Dim dt = ds.RunQuery("SELECT * FROM ATV_Auftrag WHERE ID=@id", ds.GetNewParameter("@id", id))
            Return If(dt.Rows.Count = 0, Nothing, dt.DefaultView(0))
        End Function

        Public Shared Function GetPositions(ds As ISHDataSource, auftragId As String) As DataTable
            Return ds.RunQuery("SELECT * FROM ATV_Position WHERE AuftragID=@id ORDER BY ID", ds.GetNewParameter("@id", CInt(auftragId)))
        End Function

        ''' <summary>The orders (templates only, when asked) to pick from, with their internal number as sort key.</summary>
        Public Shared Function GetAuftragAndPositionsForSelection(ds As ISHDataSource, onlyTemplates As Boolean) As DataTable
            Return ds.RunQuery("SELECT ID AS id, Auftragsnummer AS sort, Kurztitel AS kurztitel, Auftragsnummer AS auftragsnummer, NummerIntern FROM ATV_Auftrag WHERE @templates = 0 OR Vorlage = 1 ORDER BY Auftragsnummer",
                               ds.GetNewParameter("@templates", onlyTemplates))
        End Function

        ''' <summary>The assignments of an element (all keys, or those of one key).</summary>
        Public Shared Function GetAssigns(ds As ISHDataSource, hid As String, key As String) As DataTable
            Return ds.RunQuery("SELECT AuftragID, HID, [KEY] AS key, VALUE AS value FROM ATV_Auftrag_Zuw WHERE HID=@hid AND (@key = '' OR [KEY]=@key)", ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@key", If(key, "")))
        End Function

        Public Shared Function GetAssignedAuftrag(ds As ISHDataSource, key As String, value As String, hid As String) As DataTable
            Return ds.RunQuery("SELECT AuftragID, HID FROM ATV_Auftrag_Zuw WHERE [KEY]=@key AND lower(VALUE)=lower(@value) AND HID=@hid", ds.GetNewParameter("@key", key), ds.GetNewParameter("@value", value), ds.GetNewParameter("@hid", hid))
        End Function

        Public Shared Sub AssignHID(ds As ISHDataSource, auftragId As Integer, hid As String, key As String, value As String)
            ds.ExcecuteNonQuery("INSERT INTO ATV_Auftrag_Zuw (AuftragID, HID, [KEY], VALUE) VALUES (@id, @hid, @key, @value)", ds.GetNewParameter("@id", auftragId), ds.GetNewParameter("@hid", hid),
                                ds.GetNewParameter("@key", key), ds.GetNewParameter("@value", value))
        End Sub

        Public Shared Sub DeleteAssignedHID(ds As ISHDataSource, auftragId As Integer, hid As String, key As String, value As String)
            ds.ExcecuteNonQuery("DELETE FROM ATV_Auftrag_Zuw WHERE AuftragID=@id AND HID=@hid AND [KEY]=@key AND VALUE=@value", ds.GetNewParameter("@id", auftragId), ds.GetNewParameter("@hid", hid),
                                ds.GetNewParameter("@key", key), ds.GetNewParameter("@value", value))
        End Sub

        ''' <summary>Whether an order is assigned to that maintenance instance.</summary>
        Public Shared Function IsAuftragCreatedForMT(ds As ISHDataSource, instanceId As Integer) As Boolean
            Return CInt(ds.GetValue("SELECT COUNT(*) FROM ATV_Auftrag_Zuw WHERE [KEY]='INS_ID' AND VALUE=@id", ds.GetNewParameter("@id", instanceId.ToString))) > 0
        End Function

        ''' <summary>A new, unsaved order row with the next order number; a sub-order of parentId when given.</summary>
        Public Shared Function GetNextAuftrag(ds As ISHDataSource, Optional kategorie As Object = Nothing, Optional bereich As Object = Nothing, Optional status As Object = Nothing, Optional parentId As Integer? = Nothing) As DataRow
            Dim table = ds.RunQuery("SELECT * FROM ATV_Auftrag WHERE 0")
            Dim row = table.NewRow
            Dim max = ds.GetValue("SELECT MAX(CAST(Auftragsnummer AS INTEGER)) FROM ATV_Auftrag")
            row("Auftragsnummer") = (If(FMCommon.IsSomething(max), CLng(max), 0) + 1).ToString
            If parentId.HasValue Then row("ParentID") = parentId.Value
            table.Rows.Add(row)
            Return row
        End Function

        ''' <summary>Stores an order row (insert when it has no ID yet, which it then gets) without telling the process management.</summary>
        Public Shared Sub SaveAuftragIgnorePM(ds As ISHDataSource, auftrag As DataRow, userId As Integer)
            Dim isNew = IsDBNull(auftrag("ID"))
            Dim manager As New InsertUpateManager(ds, "ATV_Auftrag")
            For Each column As DataColumn In auftrag.Table.Columns
                If column.ColumnName <> "ID" Then manager.AddDataParameter(column.ColumnName, auftrag(column))
            Next
            If isNew Then
                manager.PerformInsert()
                auftrag("ID") = CInt(ds.GetValue("SELECT MAX(ID) FROM ATV_Auftrag"))
            Else
                manager.AddWhereParameter("ID", auftrag("ID"))
                manager.PerformUpdate()
            End If
        End Sub

        ''' <summary>The header of the orders tab: the number of orders assigned to the element (and its sub-elements when all are shown).</summary>
        Public Shared Function GetHeaderTextForATVTab(ds As ISHDataSource, hid As String, showAllElements As Boolean) As String
            Dim count = ds.GetValue("SELECT COUNT(DISTINCT AuftragID) FROM ATV_Auftrag_Zuw WHERE HID=@hid OR (@all = 1 AND HID LIKE @hid || '-%')", ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@all", showAllElements))
            Return String.Format("Aufträge ({0})", count)
        End Function

    End Class

    Public Class FMProzessDokumente

        ''' <summary>The contract documents assigned to an element: id and number (lower case).</summary>
        Public Shared Function GetAssignedPMDocFromHID(ds As ISHDataSource, hid As String) As Dictionary(Of Integer, String)
            Return ds.RunQuery("SELECT d.ID, lower(d.NUMMER) AS NUMMER FROM T_PM_DOC d INNER JOIN T_PM_DOC_HID_ASSIGN a ON a.VERTRAGSID=d.ID WHERE a.HID=@hid", ds.GetNewParameter("@hid", hid)) _
                     .Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("ID")), Function(r) r("NUMMER").ToString)
        End Function

        ''' <summary>All assignments of contract documents to elements, with the documents' data.</summary>
        Public Shared Function GetDoc_AssignDoc(ds As ISHDataSource) As DataTable
            Return ds.RunQuery("SELECT a.HID, a.ASSIGN_UID, d.* FROM T_PM_DOC_HID_ASSIGN a INNER JOIN T_PM_DOC d ON d.ID=a.VERTRAGSID")
        End Function

        ''' <summary>The contracts (VertragsID, rkvid, number, name) assigned to an element, or all with the first row "please choose" text when no HID is given.</summary>
        Public Shared Function GetVertraege(ds As ISHDataSource, chooseText As String, a As Boolean, b As Boolean, c As Boolean, d As Boolean, e As Boolean, f As Boolean, hid As String, g As Boolean,
                                            fromDate As Date, toDate As Date, h As Boolean, minValue As Double, maxValue As Double, i As Boolean, j As Boolean, showInsurance As Boolean, assignUid As Object, filter As Object) As DataTable
            Return ds.RunQuery("SELECT d.ID AS VertragsID, d.RKVID AS rkvid, d.NUMMER, d.BEZEICHNUNG FROM T_PM_DOC d WHERE (@hid = '' OR d.ID IN (SELECT VERTRAGSID FROM T_PM_DOC_HID_ASSIGN WHERE HID=@hid)) AND (@insurance = 1 OR ifnull(d.ART, '') <> 'VERSICHERUNG')",
                               ds.GetNewParameter("@hid", If(hid, "")), ds.GetNewParameter("@insurance", showInsurance))
        End Function

        Public Shared Sub AssignPMDocToHID(ds As ISHDataSource, vertragsId As Integer, hid As String, assignUid As Object)
            ds.ExcecuteNonQuery("INSERT INTO T_PM_DOC_HID_ASSIGN (VERTRAGSID, HID, ASSIGN_UID) VALUES (@id, @hid, @uid)", ds.GetNewParameter("@id", vertragsId),
                                ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@uid", assignUid))
        End Sub

        Public Shared Sub DeletePMDocToHIDAssign(ds As ISHDataSource, vertragsId As Integer, hid As String)
            ds.ExcecuteNonQuery("DELETE FROM T_PM_DOC_HID_ASSIGN WHERE VERTRAGSID=@id AND HID=@hid", ds.GetNewParameter("@id", vertragsId), ds.GetNewParameter("@hid", hid))
        End Sub

    End Class

    ''' <summary>The saved column layouts of lists ("Themenberichte") per user (";id;", 0 for everyone) and application space.</summary>
    Public Class FMThemenbericht

        ''' <summary>The newest layout of the user, or Nothing.</summary>
        Public Shared Function LoadLastSchema(ds As ISHDataSource, userId As Integer, appSpaceName As String, appSpaceId As Guid) As DataRow
            Return ds.RunQuery("SELECT * FROM T_FM_THEMENBERICHT WHERE USERS=@users AND APPSPACE_UID=@app ORDER BY ID DESC", ds.GetNewParameter("@users", ";" & userId & ";"),
                               ds.GetNewParameter("@app", appSpaceId)).Rows.Cast(Of DataRow).FirstOrDefault
        End Function

        Public Shared Sub SaveSchema(ds As ISHDataSource, name As String, data As String, users As String, appSpaceName As String, appSpaceId As Guid)
            ds.ExcecuteNonQuery("INSERT INTO T_FM_THEMENBERICHT (NAME, Data, USERS, APPSPACE_NAME, APPSPACE_UID) VALUES (@name, @data, @users, @appname, @app)",
                                ds.GetNewParameter("@name", name), ds.GetNewParameter("@data", data), ds.GetNewParameter("@users", users),
                                ds.GetNewParameter("@appname", appSpaceName), ds.GetNewParameter("@app", appSpaceId))
        End Sub

    End Class

    ''' <summary>A name for an id, looked up in the host's company tables.</summary>
    Public MustInherit Class FirmaNameConverter

        Protected ReadOnly m_ds As ISHDataSource

        Protected Sub New(ds As ISHDataSource)
            m_ds = ds
        End Sub

        ''' <summary>The name of the row with that id, or the empty string.</summary>
        Protected MustOverride Function Lookup(id As Integer) As String

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
            Dim id As Integer
            Return If(Integer.TryParse(If(value, "").ToString, id), Lookup(id), String.Empty)
        End Function

    End Class

    ''' <summary>A company's name for its id.</summary>
    Public Class FirmaConverter
        Inherits FirmaNameConverter

        Public Sub New(ds As ISHDataSource)
            MyBase.New(ds)
        End Sub

        Protected Overrides Function Lookup(id As Integer) As String
            Return If(FMFirmen.SelectFirma(m_ds, id)?("FIRMA").ToString, String.Empty)
        End Function

    End Class

    ''' <summary>A company contact's name for its id.</summary>
    Public Class FirmaAnsprechpartnerConverter
        Inherits FirmaNameConverter

        Public Sub New(ds As ISHDataSource)
            MyBase.New(ds)
        End Sub

        Protected Overrides Function Lookup(id As Integer) As String
            Return If(FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(m_ds, id)?("ANSPRECHPERSON").ToString, String.Empty)
        End Function

    End Class

    ''' <summary>The user's document clipboard: the user picks documents to insert.</summary>
    Public Class FDocClip
        Inherits System.Windows.Forms.Form

        Private ReadOnly m_List As New System.Windows.Forms.ListBox With {.Dock = System.Windows.Forms.DockStyle.Fill, .SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended, .DisplayMember = "LABEL", .ValueMember = "ID"}

        Public Sub New(ds As ISHDataSource, userId As Integer)
            Text = "Dokumentenablage"
            m_List.DataSource = ds.RunQuery("SELECT ix.ID, ix.LABEL FROM T_DOC_CLIPBOARD c INNER JOIN ixDoc ix ON ix.ID=c.DOCID WHERE c.USERID=@user", ds.GetNewParameter("@user", userId))
            Controls.Add(m_List)
            Controls.Add(New System.Windows.Forms.Button With {.Text = "OK", .DialogResult = System.Windows.Forms.DialogResult.OK, .Dock = System.Windows.Forms.DockStyle.Bottom})
        End Sub

        Public ReadOnly Property SelectedDocIds As List(Of Integer)
            Get
                Return m_List.SelectedItems.Cast(Of DataRowView).Select(Function(r) CInt(r("ID"))).ToList
            End Get
        End Property

    End Class

End Namespace
