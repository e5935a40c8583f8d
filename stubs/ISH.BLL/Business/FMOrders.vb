' Stand-in for the host's order, contract and report-layout layers (ISH.BLL.FMAuftragsverwaltung, FMProzessDokumente,
' FMThemenbericht) and its company converters: plain SQL on the host tables ATV_*, T_PM_DOC*, T_FM_THEMENBERICHT.
Imports System.Globalization
Imports ISH.XMLStructure

Namespace ISH.BLL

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

    End Class

    Public Class FMProzessDokumente

        ''' <summary>The contract documents assigned to an element: id and number (lower case).</summary>
        Public Shared Function GetAssignedPMDocFromHID(ds As ISHDataSource, hid As String) As Dictionary(Of Integer, String)
            Return ds.RunQuery("SELECT d.ID, lower(d.NUMMER) AS NUMMER FROM T_PM_DOC d INNER JOIN T_PM_DOC_HID_ASSIGN a ON a.VERTRAGSID=d.ID WHERE a.HID=@hid", ds.GetNewParameter("@hid", hid)) _
                     .Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("ID")), Function(r) r("NUMMER").ToString)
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
        Implements System.Windows.Data.IValueConverter

        Protected ReadOnly m_ds As ISHDataSource

        Protected Sub New(ds As ISHDataSource)
            m_ds = ds
        End Sub

        ''' <summary>The name of the row with that id, or the empty string.</summary>
        Protected MustOverride Function Lookup(id As Integer) As String

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim id As Integer
            Return If(Integer.TryParse(If(value, "").ToString, id), Lookup(id), String.Empty)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException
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
