' Stand-in for the host's document management (ISH.BLL.Documents, ISH.BLL.FMDocuments): documents are files below a root
' folder, registered in the host tables ixDoc (file, key) and T_DOC_EXT (category, keyword, description), assigned to
' further elements in T_DOC_ASSIGN and put on a user's clipboard in T_DOC_CLIPBOARD.
Imports ISH.XMLStructure

Namespace ISH.BLL.Documents

    Public Enum DocumentAssignType
        All
        HID
    End Enum

    Public Class DocumentAssign
        Public Property ID As Integer
        Public Property DocId As Integer
        Public Property AssignType As DocumentAssignType
        Public Property AssignKey As String
    End Class

    ''' <summary>A document: its file, what it is keyed to, its category and keyword.</summary>
    Public Class Document
        Public Property Id As Integer
        Public Property Name As String
        Public Property Bezeichnung As String
        Public Property Kurzinfo As String
        Public Property Category As Integer
        Public Property Word As Integer
        ''' <summary>The file to store (on add).</summary>
        Public Property SourceFile As String
        ''' <summary>The stored file.</summary>
        Public Property DestFile As String
        Public Property RootFolder As String
        Public Property KeyType As DocumentHelper.DocumentKeyType
        Public Property Key As String
        Public Property Sub_Key_Type As String
        Public Property Sub_Key_Value As String
        Public Property DataType As DocumentHelper.DocumentDataType
        Public Property AppSpaceUid As String
        Public Property Thumbnail As Byte()

        Public Function ToXmlString() As String
            Return New XElement("Document", New XAttribute("Id", Id), New XAttribute("Name", If(Name, "")), New XAttribute("File", If(DestFile, If(SourceFile, ""))),
                                New XAttribute("KeyType", KeyType), New XAttribute("Key", If(Key, ""))).ToString
        End Function
    End Class

    Public Class DocumentHelper

        Public Enum DocumentKeyType
            HID
            Element
            PI
        End Enum

        Public Enum DocumentDataType
            File
            PIDX_UID
        End Enum

        ''' <summary>Copies the source file into the root folder and registers it; sets the document's Id and DestFile.</summary>
        Public Shared Sub AddDocument(doc As Document, ds As ISHDataSource, pm As PlugInLib.PlugInManager, userId As Integer)
            IO.Directory.CreateDirectory(doc.RootFolder)
            Dim ext = IO.Path.GetExtension(doc.SourceFile).TrimStart("."c)
            Dim label = If(String.IsNullOrEmpty(doc.Name), IO.Path.GetFileNameWithoutExtension(doc.SourceFile), doc.Name)
            doc.DestFile = IO.Path.Combine(doc.RootFolder, label & "." & ext)
            IO.File.Copy(doc.SourceFile, doc.DestFile, True)
            ds.ExcecuteNonQuery("INSERT INTO ixDoc (NAME, LABEL, TOOLTIP, PATH, EXT, KEY_TYPE, KEY_VALUE, SUB_KEY_TYPE, SUB_KEY_VALUE, APPSPACE_UID, DATATYPE, RKV, CRUID, CRDAT) " &
                                "VALUES (@name, @label, @info, @path, @ext, @keytype, @key, @subtype, @subvalue, @app, @datatype, @key, @user, @now)",
                                ds.GetNewParameter("@name", label), ds.GetNewParameter("@label", label), ds.GetNewParameter("@info", doc.Kurzinfo), ds.GetNewParameter("@path", doc.RootFolder),
                                ds.GetNewParameter("@ext", ext), ds.GetNewParameter("@keytype", doc.KeyType.ToString), ds.GetNewParameter("@key", doc.Key), ds.GetNewParameter("@subtype", doc.Sub_Key_Type),
                                ds.GetNewParameter("@subvalue", doc.Sub_Key_Value), ds.GetNewParameter("@app", doc.AppSpaceUid), ds.GetNewParameter("@datatype", doc.DataType.ToString),
                                ds.GetNewParameter("@user", userId), ds.GetNewParameter("@now", Date.Now))
            doc.Id = CInt(ds.GetValue("SELECT MAX(ID) FROM ixDoc"))
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_EXT (DOCID, CATEGORYID, WID, BEZEICHNUNG, RKV_ID) VALUES (@id, @cat, @wid, @bez, @key)",
                                ds.GetNewParameter("@id", doc.Id), ds.GetNewParameter("@cat", doc.Category), ds.GetNewParameter("@wid", doc.Word),
                                ds.GetNewParameter("@bez", If(doc.Bezeichnung, label)), ds.GetNewParameter("@key", doc.Key))
        End Sub

        Public Shared Function LoadDocument(id As Integer, ds As ISHDataSource) As Document
            Return FMDocuments.SelectDocument(ds, id)
        End Function

        ''' <summary>The document with its thumbnail: the stored one, else the file itself when it is an image.</summary>
        Public Shared Function LoadDocumentThumbnail(id As Integer, ds As ISHDataSource) As Document
            Dim doc = LoadDocument(id, ds)
            Dim stored = ds.GetValue("SELECT Thumbnail FROM T_DOC_BIN WHERE DocId=@id", ds.GetNewParameter("@id", id))
            If TypeOf stored Is Byte() Then
                doc.Thumbnail = DirectCast(stored, Byte())
            ElseIf doc IsNot Nothing AndAlso IO.File.Exists(doc.DestFile) AndAlso {".png", ".jpg", ".jpeg", ".bmp", ".gif"}.Contains(IO.Path.GetExtension(doc.DestFile).ToLowerInvariant) Then
                doc.Thumbnail = IO.File.ReadAllBytes(doc.DestFile)
            End If
            Return doc
        End Function

        Public Shared Function OpenDocumentAsStream(id As Integer, ds As ISHDataSource, openReadOnly As Boolean) As IO.Stream
            Return New IO.FileStream(LoadDocument(id, ds).DestFile, IO.FileMode.Open, If(openReadOnly, IO.FileAccess.Read, IO.FileAccess.ReadWrite))
        End Function

        ''' <summary>Opens the document's file with the program the system associates with it.</summary>
        Public Shared Sub OpenDocument(id As Integer, ds As ISHDataSource)
            Process.Start(New ProcessStartInfo(LoadDocument(id, ds).DestFile) With {.UseShellExecute = True})
        End Sub

        Public Shared Sub OpenDocumentForEdit(id As Integer, ds As ISHDataSource)
            OpenDocument(id, ds)
        End Sub

        ''' <summary>Unregisters a document and its assignments and deletes its file.</summary>
        Public Shared Sub RemoveDocument(ds As ISHDataSource, id As Integer, pm As PlugInLib.PlugInManager)
            Dim doc = LoadDocument(id, ds)
            For Each table In {"T_DOC_ASSIGN", "T_DOC_EXT", "T_DOC_CLIPBOARD"}
                ds.ExcecuteNonQuery("DELETE FROM " & table & " WHERE DOCID=@id", ds.GetNewParameter("@id", id))
            Next
            ds.ExcecuteNonQuery("DELETE FROM ixDoc WHERE ID=@id", ds.GetNewParameter("@id", id))
            If doc IsNot Nothing AndAlso IO.File.Exists(doc.DestFile) Then IO.File.Delete(doc.DestFile)
        End Sub

        ''' <summary>Copies the documents' files into a folder the user picks; False when the user cancels.</summary>
        Public Shared Function SaveDocument(ds As ISHDataSource, ids As List(Of Integer)) As Boolean
            Using dialog As New System.Windows.Forms.FolderBrowserDialog
                If dialog.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Return False
                For Each id In ids
                    Dim file = LoadDocument(id, ds).DestFile
                    IO.File.Copy(file, IO.Path.Combine(dialog.SelectedPath, IO.Path.GetFileName(file)), True)
                Next
            End Using
            Return True
        End Function

    End Class

    ''' <summary>The dialog in which the user picks a file, category and keyword for a new or changed document.</summary>
    Public Class FDocAdd
        Inherits System.Windows.Forms.Form

        ''' <param name="words">The keywords offered, as "categoryId,wordId" pairs separated by ";"; empty: all.</param>
        Public Sub New(ds As ISHDataSource, user As Secure.Interface.SecureUser, categories As String, words As String, documentFileName As String)
            Me.DocumentFileName = documentFileName
            Text = "Dokument"
            Dim filter = If(words, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim pairs = ds.RunQuery("SELECT w.CATEGORYID, w.WID, c.CATEGORY, w.WORD FROM T_DOC_WORDTOCAT w INNER JOIN T_DOC_CAT c ON c.CATEGORYID=w.CATEGORYID ORDER BY c.CATEGORY, w.SORTIERUNG").Rows.Cast(Of DataRow) _
                             .Where(Function(r) filter.Length = 0 OrElse filter.Contains(r("CATEGORYID").ToString & "," & r("WID").ToString)).ToList
            Dim txtFile As New System.Windows.Forms.TextBox With {.Width = 300}
            Dim cmdBrowse As New System.Windows.Forms.Button With {.Text = "..."}
            Dim txtName As New System.Windows.Forms.TextBox With {.Width = 300}
            Dim txtDescription As New System.Windows.Forms.TextBox With {.Width = 300}
            Dim cmbWord As New System.Windows.Forms.ComboBox With {.Width = 300, .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList}
            cmbWord.Items.AddRange(pairs.Select(Function(r) r("CATEGORY").ToString & " - " & r("WORD").ToString).ToArray)
            Dim ok As New System.Windows.Forms.Button With {.Text = "OK", .DialogResult = System.Windows.Forms.DialogResult.OK}
            Dim panel As New System.Windows.Forms.FlowLayoutPanel With {.Dock = System.Windows.Forms.DockStyle.Fill, .FlowDirection = System.Windows.Forms.FlowDirection.TopDown}
            For Each control In {New System.Windows.Forms.Label With {.Text = "Datei"}, txtFile, cmdBrowse, New System.Windows.Forms.Label With {.Text = "Name"}, txtName,
                                 New System.Windows.Forms.Label With {.Text = "Bezeichnung"}, txtDescription, New System.Windows.Forms.Label With {.Text = "Kategorie - Schlagwort"}, cmbWord, ok}
                panel.Controls.Add(control)
            Next
            Controls.Add(panel)
            AcceptButton = ok
            AddHandler cmdBrowse.Click, Sub()
                                            Using dialog As New System.Windows.Forms.OpenFileDialog
                                                If dialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then txtFile.Text = dialog.FileName
                                            End Using
                                        End Sub
            AddHandler Load, Sub()
                                 txtFile.Text = DocumentFileName
                                 txtName.Text = DocumentName
                                 txtDescription.Text = DocumentDescription
                                 cmbWord.SelectedIndex = pairs.FindIndex(Function(r) CInt(r("CATEGORYID")) = SelectedCategory AndAlso CInt(r("WID")) = SelectedWord)
                             End Sub
            AddHandler FormClosing, Sub()
                                        If DialogResult <> System.Windows.Forms.DialogResult.OK Then Return
                                        DocumentFileName = txtFile.Text
                                        DocumentName = txtName.Text
                                        DocumentDescription = txtDescription.Text
                                        If cmbWord.SelectedIndex >= 0 Then
                                            SelectedCategory = CInt(pairs(cmbWord.SelectedIndex)("CATEGORYID"))
                                            SelectedWord = CInt(pairs(cmbWord.SelectedIndex)("WID"))
                                        End If
                                    End Sub
        End Sub

        Public Property SelectedCategory As Integer
        Public Property SelectedWord As Integer
        Public Property DocumentFileName As String
        Public Property DocumentName As String
        Public Property DocumentDescription As String

        Private m_Document As New Document

        ''' <summary>The document the dialog describes: a given one is shown and changed.</summary>
        Public Property Document As Document
            Get
                m_Document.SourceFile = DocumentFileName
                m_Document.Name = DocumentName
                m_Document.Bezeichnung = DocumentDescription
                m_Document.Category = SelectedCategory
                m_Document.Word = SelectedWord
                Return m_Document
            End Get
            Set(value As Document)
                m_Document = value
                DocumentFileName = value.DestFile
                DocumentName = value.Name
                DocumentDescription = value.Bezeichnung
                SelectedCategory = value.Category
                SelectedWord = value.Word
            End Set
        End Property

    End Class

End Namespace

Namespace ISH.BLL

    Public Class FMDocuments

        ''' <summary>
        ''' The documents of an element (Zuweisungsart "Element"; "Unterelement" rows of sub-elements when asked for), those
        ''' assigned to it ("Zuweisung", with AssignId), or with inherited the ones keyed to its parent elements; filtered by
        ''' category, keyword, runtime end, creation dates and document ids ("1,2"). IsAssign is 1 for the assigned ones.
        ''' </summary>
        Public Shared Function SelectDocuments(ds As ISHDataSource, keyType As Documents.DocumentHelper.DocumentKeyType, hid As String, categoryId As Integer, wordId As Integer,
                                               lzDate As Date?, documentIds As String, inherited As Boolean, subElements As Boolean, filter As Object, dateFrom As Date?, dateTo As Date?,
                                               Optional assignType As Documents.DocumentAssignType = Documents.DocumentAssignType.All, Optional assignKey As String = Nothing, Optional onlyAssigned As Boolean = False) As DataTable
            Dim columns = "SELECT ix.ID, ix.NAME AS Name, ix.LABEL AS Label, ix.TOOLTIP AS Tooltip, ix.PATH AS Path, ix.EXT AS Ext, ix.TYPE AS Type, ix.WORDS AS Words, ix.CATEGORIES AS Categories, " &
                         "ext.CATEGORYID AS CategoryID, ext.WID, ext.BEZEICHNUNG AS Bezeichnung, ext.AZ, ext.DATUM_VERTRAG AS Datum_Vertrag, ext.DATUM_BEGINN AS Datum_Beginn, ext.DATUM_ENDE AS Datum_Ende, " &
                         "ext.DATUM_ERINNERUNG AS Datum_Erinnerung, cat.CATEGORY AS Category, cat.CATDIR AS CatDir, word.WORD AS Word, ix.RKV, ext.RKV_ID, ix.KEY_TYPE, ix.KEY_VALUE, " &
                         "ext.SCHLAGWOERTER AS Schlagwoerter, ext.SCHLAGWOERTER2 AS Schlagwoerter2, ext.FIRMENID AS FirmenID, ix.SUB_KEY_TYPE AS Sub_Key_Type, ix.SUB_KEY_VALUE AS Sub_Key_Value, "
            Dim from = " FROM ixDoc ix INNER JOIN T_DOC_EXT ext ON ext.DOCID=ix.ID LEFT JOIN T_DOC_CAT cat ON cat.CATEGORYID=ext.CATEGORYID LEFT JOIN T_DOC_WORDTOCAT word ON word.CATEGORYID=ext.CATEGORYID AND word.WID=ext.WID "
            Dim filters = " AND (@cat <= 0 OR ext.CATEGORYID=@cat) AND (@wid <= 0 OR ext.WID=@wid) AND (@lz IS NULL OR ext.DATUM_ENDE IS NULL OR ext.DATUM_ENDE >= @lz)" &
                          " AND (@from IS NULL OR ix.CRDAT >= @from) AND (@to IS NULL OR ix.CRDAT < @to)" &
                          If(String.IsNullOrEmpty(documentIds), "", " AND ix.ID IN (" & String.Join(",", documentIds.Split(","c).Select(Function(i) CInt(i.Trim("'"c, " "c)))) & ")")
            Dim sql As String
            If inherited Then
                sql = columns & "'Vererbt' AS Zuweisungsart, ix.KEY_VALUE AS Zuweisungstext, ix.KEY_VALUE AS HID, NULL AS AssignId, 0 AS IsAssign" & from & "WHERE @hid LIKE ix.KEY_VALUE || '-%'" & filters
            Else
                sql = columns & "CASE WHEN ix.KEY_VALUE=@hid THEN 'Element' ELSE 'Unterelement' END AS Zuweisungsart, ix.KEY_VALUE AS Zuweisungstext, ix.KEY_VALUE AS HID, NULL AS AssignId, 0 AS IsAssign" & from &
                      "WHERE (ix.KEY_VALUE=@hid OR (@sub = 1 AND ix.KEY_VALUE LIKE @hid || '-%'))" & filters &
                      " UNION ALL " & columns & "'Zuweisung' AS Zuweisungsart, a.ASSIGN_KEY_STR AS Zuweisungstext, a.ASSIGN_KEY_STR AS HID, a.ID AS AssignId, 1 AS IsAssign" & from &
                      "INNER JOIN T_DOC_ASSIGN a ON a.DOCID=ix.ID WHERE a.ASSIGN_KEY_STR=@hid" & filters
            End If
            Return ds.RunQuery(sql, ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@sub", subElements), ds.GetNewParameter("@cat", categoryId), ds.GetNewParameter("@wid", wordId),
                               ds.GetNewParameter("@lz", lzDate), ds.GetNewParameter("@from", dateFrom?.Date), ds.GetNewParameter("@to", dateTo?.Date.AddDays(1)))
        End Function

        ''' <summary>The document of that id, or Nothing.</summary>
        Public Shared Function SelectDocument(ds As ISHDataSource, id As Integer) As Documents.Document
            Dim row = ds.RunQuery("SELECT ix.*, ext.CATEGORYID, ext.WID, ext.BEZEICHNUNG FROM ixDoc ix LEFT JOIN T_DOC_EXT ext ON ext.DOCID=ix.ID WHERE ix.ID=@id", ds.GetNewParameter("@id", id)).Rows.Cast(Of DataRow).FirstOrDefault
            If row Is Nothing Then Return Nothing
            Return New Documents.Document With {.Id = id, .Name = row("LABEL").ToString, .Bezeichnung = row("BEZEICHNUNG").ToString, .Kurzinfo = row("TOOLTIP").ToString,
                .Category = If(IsDBNull(row("CATEGORYID")), 0, CInt(row("CATEGORYID"))), .Word = If(IsDBNull(row("WID")), 0, CInt(row("WID"))), .RootFolder = row("PATH").ToString,
                .DestFile = IO.Path.Combine(row("PATH").ToString, row("LABEL").ToString & "." & row("EXT").ToString), .Key = row("KEY_VALUE").ToString,
                .Sub_Key_Type = row("SUB_KEY_TYPE").ToString, .Sub_Key_Value = row("SUB_KEY_VALUE").ToString, .AppSpaceUid = row("APPSPACE_UID").ToString}
        End Function

        ''' <summary>Stores a document's description, category and keyword.</summary>
        Public Shared Sub UpdateDocument(ds As ISHDataSource, doc As Documents.Document, userId As Integer)
            ds.ExcecuteNonQuery("UPDATE T_DOC_EXT SET CATEGORYID=@cat, WID=@wid, BEZEICHNUNG=@bez WHERE DOCID=@id", ds.GetNewParameter("@cat", doc.Category), ds.GetNewParameter("@wid", doc.Word),
                                ds.GetNewParameter("@bez", doc.Bezeichnung), ds.GetNewParameter("@id", doc.Id))
            ds.ExcecuteNonQuery("UPDATE ixDoc SET TOOLTIP=@info, CHUID=@user, CHDAT=@now WHERE ID=@id", ds.GetNewParameter("@info", doc.Kurzinfo), ds.GetNewParameter("@user", userId),
                                ds.GetNewParameter("@now", Date.Now), ds.GetNewParameter("@id", doc.Id))
        End Sub

        Public Shared Function ExistsDocumentAssign(ds As ISHDataSource, assign As Documents.DocumentAssign) As Integer
            Return CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_ASSIGN WHERE DOCID=@doc AND ASSIGN_TYPE=@type AND ASSIGN_KEY_STR=@key", ds.GetNewParameter("@doc", assign.DocId),
                                    ds.GetNewParameter("@type", assign.AssignType.ToString), ds.GetNewParameter("@key", assign.AssignKey)))
        End Function

        Public Shared Sub InsertDocumentAssign(ds As ISHDataSource, assign As Documents.DocumentAssign, userId As Integer)
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_ASSIGN (DOCID, ASSIGN_TYPE, ASSIGN_KEY_STR, CRUID, CRDAT) VALUES (@doc, @type, @key, @user, @now)", ds.GetNewParameter("@doc", assign.DocId),
                                ds.GetNewParameter("@type", assign.AssignType.ToString), ds.GetNewParameter("@key", assign.AssignKey), ds.GetNewParameter("@user", userId), ds.GetNewParameter("@now", Date.Now))
        End Sub

        Public Shared Sub DeleteDocumentAssign(ds As ISHDataSource, assignId As Integer)
            ds.ExcecuteNonQuery("DELETE FROM T_DOC_ASSIGN WHERE ID=@id", ds.GetNewParameter("@id", assignId))
        End Sub

        Public Shared Function ExistsDocumentInClipboard(ds As ISHDataSource, docId As Integer, userId As Integer) As Integer
            Return CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_CLIPBOARD WHERE DOCID=@doc AND USERID=@user", ds.GetNewParameter("@doc", docId), ds.GetNewParameter("@user", userId)))
        End Function

        Public Shared Sub InsertDocumentToClipboard(ds As ISHDataSource, docId As Integer, userId As Integer)
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_CLIPBOARD (DOCID, USERID) VALUES (@doc, @user)", ds.GetNewParameter("@doc", docId), ds.GetNewParameter("@user", userId))
        End Sub

        ''' <summary>Creates a document category unless it exists.</summary>
        Public Shared Sub CreateCategory(ds As ISHDataSource, categoryId As String, category As String, catDir As String, owner As String)
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_CAT (CATEGORYID, CATEGORY, CATDIR) SELECT @id, @cat, @dir WHERE NOT EXISTS (SELECT 1 FROM T_DOC_CAT WHERE CATEGORYID=@id)",
                                ds.GetNewParameter("@id", CInt(categoryId)), ds.GetNewParameter("@cat", category), ds.GetNewParameter("@dir", catDir))
        End Sub

        ''' <summary>Creates a keyword of a category unless it exists.</summary>
        Public Shared Sub CreateWord(ds As ISHDataSource, categoryId As Integer, wid As Integer, word As String)
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_WORDTOCAT (CATEGORYID, WID, WORD) SELECT @cat, @wid, @word WHERE NOT EXISTS (SELECT 1 FROM T_DOC_WORDTOCAT WHERE CATEGORYID=@cat AND WID=@wid)",
                                ds.GetNewParameter("@cat", categoryId), ds.GetNewParameter("@wid", wid), ds.GetNewParameter("@word", word))
        End Sub

    End Class

End Namespace
