' Builds a cost summary for the selected element and every element below it. The refresh command
' runs GetData, which sends one SQL query joining PIDX entries to their ATV_Auftrag records and
' child position records. AddPerson then turns person numbers into idents, and the result is
' published as PosSummaryData. CalcPosSum totals the Kosten of rows with status 10, 20 or 60, and
' reruns whenever the view raises ListChanged. View and Edit commands clear the data and status
' texts outside template regions.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports ISH
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports System.Text
Imports Microsoft.Practices.Prism.Commands
Imports ISH.PlugInLib

Public Class ATPosSummaryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Replaced by every refresh, and set to Nothing when the query fails or a View/Edit command
    ''' resets the summary.
    ''' </summary>
    Private m_PosSummaryData As DataView
    Private m_CommandRefreshSummary As DelegateCommand(Of Object)
    ''' <summary>
    ''' Status texts shown before the first query. The view/edit handler resets both, and each
    ''' refresh replaces both.
    ''' </summary>
    Private m_SummaryInfo As String = "Es wurden noch keine Daten abgefragt."
    Private m_PosSummarySum As String = "keine Summe"

    Public Property PosSummaryData As DataView
        Get
            Return m_PosSummaryData
        End Get
        Set(value As DataView)
            m_PosSummaryData = value
            OnPropertyChanged("PosSummaryData")
        End Set
    End Property

    ''' <summary>
    ''' Read from the active project on every access, so queries use its default data source and not
    ''' the ds handed to the constructor, which is only passed to the base class.
    ''' </summary>
    Private ReadOnly Property DS As ISHDataSource
        Get
            Return XMLProject.ActiveProject.DefaultDataSource
        End Get
    End Property

    Public ReadOnly Property CommandRefreshSummary As DelegateCommand(Of Object)
        Get
            Return m_CommandRefreshSummary
        End Get
    End Property

    Public ReadOnly Property SummaryDataInfo As String
        Get
            Return m_SummaryInfo
        End Get
    End Property

    Public ReadOnly Property PosSummarySum As String
        Get
            Return m_PosSummarySum
        End Get
    End Property

    Public Sub New(
        eventaggregator As IEventAggregator,
        appSpace As ApplicationSpace,
        container As IUnityContainer,
        ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        m_CommandRefreshSummary = New DelegateCommand(Of Object)(AddressOf OnRefreshSummary, AddressOf OnCanRefreshSummary)
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Template regions keep their content; elsewhere, opening or editing an object discards
        ' the previous element's rows and totals.
        If Not IsTemplateRegion Then
            If e.Command.Name = "TORRANOR_Object_View" Or e.Command.Name = "TORRANOR_Object_Edit" Then
                PosSummaryData = Nothing
                m_SummaryInfo = "Es wurden noch keine Daten abgefragt."
                m_PosSummarySum = "keine Summe"
                OnPropertyChanged("SummaryDataInfo")
                OnPropertyChanged("PosSummarySum")
                OnPropertyChanged("PosSummaryData")
            End If
        End If
    End Sub

    Private Sub OnRefreshSummary(param As Object)
        ' GetData must run before CalcPosSum, which totals the freshly published view. If GetData
        ' fails, PosSummaryData is Nothing, the loop in CalcPosSum throws and is logged, and the
        ' sum text keeps its old value while the info text still gets the new timestamp.
        GetData()
        m_SummaryInfo = "Daten abgefragt am " & Now.ToString("dd.MM.yyyy HH:mm")
        CalcPosSum()
        OnPropertyChanged("SummaryDataInfo")
    End Sub

    Private Function OnCanRefreshSummary(param As Object) As Boolean
        If IsTemplateRegion Then
            Return False
        End If
        Return PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy("Auftragsverwaltung").AllowRead
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value stays inside a quoted SQL literal, for example a'b
    ''' becomes a''b; Nothing yields an empty string.
    ''' </summary>
    Private Shared Function EscapeSqlValue(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If
        Return value.Replace("'", "''")
    End Function

    Private Sub GetData()
        Dim data As DataView = Nothing
        Try
            Dim cmd As New System.Text.StringBuilder
            ' Each CASE column takes the position's value when it is neither NULL nor empty, and
            ' otherwise falls back to the parent record's value. BearbeiterPNR and Auftraggeber
            ' still hold semicolon-separated person numbers here.
            cmd.Append("select p.HID,p.name,kat.Kategorie,auf.Kosten , ish_torranor.GetFullElementName(p.hid,' - ',p.intend - 2) as Anlagenbezeichnung,atv_pos.Kurztitel,a.StatusNum,")
            cmd.AppendLine()
            cmd.Append("a.Endedatum,")
            cmd.AppendLine()
            cmd.Append("atv_pos.Erledigungsdatum as AuftragErledigung,")
            cmd.AppendLine()
            cmd.Append("a.Beginndatum,a.Anlage,p.HID as anlagenid,s.StatusText")
            cmd.AppendLine()
            cmd.Append(",a.Auftragsnummer, f.Firma,RTRIM (per.IDENT) as Bearbeiter,")
            cmd.AppendLine()
            cmd.Append("(case when atv_pos.Bearbeiter is NULL or  atv_pos.Bearbeiter ='' then a.Bearbeiter else atv_pos.Bearbeiter end) as BearbeiterPNR,")
            cmd.AppendLine()
            cmd.Append(" (case when atv_pos.Auftraggeber is NULL or  atv_pos.Auftraggeber ='' then a.Auftraggeber else atv_pos.Auftraggeber end) as Auftraggeber,")
            cmd.AppendLine()
            cmd.Append("(case when atv_pos.Bemerkung is NULL or  atv_pos.Bemerkung ='' then a.Bemerkung else atv_pos.Bemerkung end) as Bemerkung")
            cmd.AppendLine()
            cmd.Append("from ish_torranor.PIDX as p")
            cmd.AppendLine()
            cmd.Append("inner join ATV_Auftrag_Zuw as zuw on p.HID = zuw.HID")
            cmd.AppendLine()
            cmd.Append("inner join ATV_Auftrag as a on zuw.AuftragID = a.ID")
            cmd.AppendLine()
            cmd.Append("inner join ATV_Status as s on a.StatusNum = s.StatusNum")
            cmd.AppendLine()
            ' Child records with IsPos <> 0 are joined by ParentID, so a record with three
            ' positions yields three rows, and one without positions yields a single row with NULL
            ' position columns. Kosten comes from ATV_Aufwand through the position ID, so rows
            ' without a position have no cost.
            cmd.Append("left join (")
            cmd.AppendLine()
            cmd.Append("select * from ATV_Auftrag where IsPos <> 0")
            cmd.AppendLine()
            cmd.Append(") as atv_pos on a.ID = atv_pos.ParentID")
            cmd.AppendLine()
            cmd.Append("left join ATV_Kategorie as kat on a.Kategorie = kat.ID")
            cmd.AppendLine()
            cmd.Append("left join ATV_Aufwand as auf on atv_pos.ID = auf.AuftragID")
            cmd.AppendLine()
            cmd.Append("left join T_FIRMENVERWALTUNG as f on (case when atv_pos.Firma is null or atv_pos.Firma = '' then  a.Firma else atv_pos.Firma end)  = f.AutoId")
            cmd.AppendLine()
            cmd.Append("left join T_FMS_Person as per on REPLACE(atv_pos.Bearbeiter,';','') = per.PNR")
            cmd.AppendLine()
            ' Matches the element and its descendants by HID prefix: for HID 12-3, rows 12-3 and
            ' 12-3-1 qualify, but 12-30 does not, because the pattern needs the dash. With no
            ' element selected, reading HID throws and the catch below reports it.
            cmd.Append("where a.statusnum not in (70,700,999) and (p.HID like '" & EscapeSqlValue(m_SelectedElement.HID.Value) & "-%' OR p.HID = '" & EscapeSqlValue(m_SelectedElement.HID.Value) & "')")
            cmd.AppendLine()
            ' The fragment starting with -- is an SQL comment that the following AppendLine ends,
            ' so the line breaks between fragments are required.
            cmd.Append("and p.TYPE_UID in")
            cmd.AppendLine()
            cmd.Append("(  select t.TYPE_UID from ish_torranor.TYPES as t")
            cmd.AppendLine()
            cmd.Append("--inner join ish_torranor.TYPE_GROUPS_ASSIGN as asg on t.TYPEID = asg.TYPEID")
            cmd.AppendLine()
            cmd.Append("inner join ish_torranor.TYPE_GROUPS as g on t.GROUP_UID = g.GROUP_UID")
            cmd.AppendLine()
            cmd.Append(")")
            cmd.AppendLine()
            cmd.Append("order by Anlagenbezeichnung, a.beginndatum desc")

            data = AddPerson(DS.RunQuery(cmd.ToString))
            AddHandler data.ListChanged, AddressOf OnPosSummaryChanged

        Catch ex As Exception
            MsgBox(ex.ToString, vbExclamation, "Daten abfragen...")
        Finally
            ' Placed in Finally so a failed query still replaces the old view with Nothing rather
            ' than leaving stale rows bound.
            PosSummaryData = data
            If PosSummaryData IsNot Nothing Then
                PosSummaryData.RowFilter = Nothing
            End If
        End Try
    End Sub

    Private Sub CalcPosSum()
        Try
            Dim Sum As Double = 0.0
            For Each Row In PosSummaryData
                ' Kosten is parsed with the current culture, and DBNull or non-numeric text is
                ' skipped. Because the loop walks the view, rows hidden by a RowFilter are not
                ' counted. Example: 100.5 at status 10, 20 at status 60 and 50 at status 30 give
                ' 120.5, shown with two decimals and the culture's separators.
                If Row("StatusNum") = 10 Or Row("StatusNum") = 20 Or Row("StatusNum") = 60 Then
                    Dim Kosten As Double = 0.0
                    If Double.TryParse(Row("Kosten").ToString(), Kosten) Then
                        Sum += Kosten
                    End If
                End If
            Next
            m_PosSummarySum = "Summe: " & Format(Sum, "N2") & " €"
            OnPropertyChanged("PosSummarySum")
        Catch ex As Exception
            ' Errors are only logged; PosSummarySum keeps its previous text.
            LogHandler.LogError(GetType(ATPosSummaryViewModel), "Fehler beim berechnen der Summe.", ex)
        End Try
    End Sub

    Private Sub OnPosSummaryChanged(sender As Object, e As EventArgs)
        CalcPosSum()
    End Sub

    ''' <summary>
    ''' Works on the table in place. It adds a numeric KostenNum column and replaces the
    ''' person-number lists with comma-separated idents, running one T_FMS_Person query per number.
    ''' An error silently stops processing and returns the table as far as it got. A Nothing table
    ''' makes the final DefaultView access throw to GetData.
    ''' </summary>
    Private Function AddPerson(datatable As DataTable) As DataView
        Try
            datatable.Columns.Add("KostenNum", GetType(Double))
            For Each row As DataRow In datatable.Rows
                Try
                    ' DBNull and values CDbl cannot convert both become 0.
                    If IsDBNull(row.Item("Kosten")) Then
                        row.Item("KostenNum") = 0
                    Else
                        row.Item("KostenNum") = CDbl(row.Item("Kosten"))
                    End If
                Catch ex As Exception
                    row.Item("KostenNum") = 0
                End Try
                'Bearbeiter
                Dim persons As String() = row.Item("BearbeiterPNR").ToString().Split(";")
                Dim ident As String = ""
                ' Empty parts, such as those left by a trailing semicolon, are skipped, and
                ' numbers with no matching person are dropped.
                For Each person As String In persons
                    If person <> String.Empty Then
                        Dim Klartext As String = "SELECT RTRIM(IDENT) as IDENT FROM T_FMS_Person WHERE PNR = '" & EscapeSqlValue(person) & "'"

                        Dim dtPerson As DataTable = DS.RunQuery(Klartext)
                        If (Not dtPerson Is Nothing AndAlso dtPerson.Rows.Count > 0) Then
                            ident += dtPerson.Rows(0).Item("IDENT").ToString & ", "
                        End If
                    End If
                Next
                ' The idents resolved from BearbeiterPNR go into Bearbeiter, replacing the joined
                ' value. The string argument converts to the characters comma and space, so "A, B,
                ' " becomes "A, B"; if nothing resolves, the column becomes empty.
                row.Item("Bearbeiter") = ident.TrimEnd(", ")

                'Auftraggeber
                persons = row.Item("Auftraggeber").ToString().Split(";")
                ident = ""
                For Each person As String In persons
                    If person <> String.Empty Then
                        Dim Klartext As String = "SELECT RTRIM(IDENT) as IDENT FROM T_FMS_Person WHERE PNR = '" & EscapeSqlValue(person) & "'"

                        Dim dtPerson As DataTable = DS.RunQuery(Klartext)
                        If (Not dtPerson Is Nothing AndAlso dtPerson.Rows.Count > 0) Then
                            ident += dtPerson.Rows(0).Item("IDENT").ToString & ", "
                        End If
                    End If
                Next
                ' Unlike the Bearbeiter case, the resolved idents overwrite the number list in the
                ' Auftraggeber column itself.
                row.Item("Auftraggeber") = ident.TrimEnd(", ")
            Next
        Catch ex As Exception

        End Try
        Return datatable.DefaultView
    End Function
End Class
