' Shows a list of billing records that can be filtered, and runs the yearly billing, posting and
' deletion for that list. LoadListe reads the billed and the not yet billed records, merges and
' sorts them, and keeps an unfiltered copy. Every filter property setter calls FilterDataGrid,
' which rebuilds Liste from that copy, and the Liste setter then recomputes the formatted Summe.
' The billing command first runs CheckConfig for every sign type in the chosen year and only then
' calls RechnungErstellen per type, which splits the records into invoices and prorates their cost
' by month. Each command reloads the list after it succeeds.
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core
Imports System.Windows.Input
Imports ISH.XMLStructure
Public Class VerrechnungslisteViewModel
    Inherits ViewModelBase

#Region "Members"
    ''' <summary>
    ''' Unfiltered, sorted copy of the loaded list; FilterDataGrid always filters from here, so
    ''' filters never stack on an already filtered table.
    ''' </summary>
    Private m_FullList As DataTable
    ''' <summary>
    ''' Currently filtered table bound to the grid; it is replaced as a whole on every filter
    ''' change.
    ''' </summary>
    Private m_Liste As DataTable
    Private m_SelectedRow As DataRowView
    Private m_Bestandnehmer As DataView
    Private m_SelectedBestandnehmer As String

    Private m_NichtVerbucht As Boolean
    Private m_NichtVerrechnet As Boolean
    Private m_Verrechnet As Boolean
    Private m_CreateDate As Date?
    Private m_SelctedYear As KeyValuePair(Of Integer, String)

    ''' <summary>
    ''' Total of the Summe column of the filtered table, already formatted for display.
    ''' </summary>
    Private m_Summe As String
    Private m_Years As Dictionary(Of Integer, String)
    Private m_RejectEvents As Boolean

#End Region

#Region "Constructor"


    Public Sub New(container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        LoadAll()
    End Sub

#End Region

    ''' <summary>
    ''' LoadListe must run first because the later steps set SelectedBestandnehmer and SelctedYear,
    ''' whose setters call FilterDataGrid, and that reads m_FullList.
    ''' </summary>
    Public Sub LoadAll()
        LoadListe()
        LoadBestandnehmer()
        LoadYears()
    End Sub

#Region "Properties"

    Public Property Liste() As DataTable
        Get
            Return m_Liste
        End Get
        Set(value As DataTable)
            m_Liste = value
            OnPropertyChanged("Liste")
            ' Recomputed on every assignment, so the total always matches the visible rows; for
            ' example 1234.5 formats as "1,234.5" with en-US separators.
            Summe = CalcSumme().ToString("#,#.##")
        End Set
    End Property

    Public Property SelectedRow() As DataRowView
        Get
            Return m_SelectedRow
        End Get
        Set(value As DataRowView)
            m_SelectedRow = value
            OnPropertyChanged("SelectedRow")
        End Set
    End Property

    Public Property Bestandnehmer() As DataView
        Get
            Return m_Bestandnehmer
        End Get
        Set(value As DataView)
            m_Bestandnehmer = value
            OnPropertyChanged("Bestandnehmer")
        End Set
    End Property

    Public Property SelectedBestandnehmer() As String
        Get
            Return m_SelectedBestandnehmer
        End Get
        Set(value As String)
            m_SelectedBestandnehmer = value
            OnPropertyChanged("SelectedBestandnehmer")
            ' Each filter setter reapplies the whole filter at once, so the order in which the
            ' user changes filters does not matter.
            FilterDataGrid()
        End Set
    End Property

    Public Property NichtVerbucht() As Boolean
        Get
            Return m_NichtVerbucht
        End Get
        Set(value As Boolean)
            m_NichtVerbucht = value
            OnPropertyChanged("NichtVerbucht")
            FilterDataGrid()
        End Set
    End Property

    Public Property NichtVerrechnet() As Boolean
        Get
            Return m_NichtVerrechnet
        End Get
        Set(value As Boolean)
            m_NichtVerrechnet = value
            OnPropertyChanged("NichtVerrechnet")
            FilterDataGrid()
        End Set
    End Property

    Public Property Verrechnet() As Boolean
        Get
            Return m_Verrechnet
        End Get
        Set(value As Boolean)
            m_Verrechnet = value
            OnPropertyChanged("Verrechnet")
            FilterDataGrid()
        End Set
    End Property

    Public Property CreateDate() As Date?
        Get
            Return m_CreateDate
        End Get
        Set(value As Date?)
            m_CreateDate = value
            OnPropertyChanged("CreateDate")
            FilterDataGrid()
        End Set
    End Property

    Public Property SelctedYear() As KeyValuePair(Of Integer, String)
        Get
            Return m_SelctedYear
        End Get
        Set(value As KeyValuePair(Of Integer, String))
            m_SelctedYear = value
            OnPropertyChanged("SelctedYear")
            FilterDataGrid()
        End Set
    End Property

    Public Property Summe() As String
        Get
            Return m_Summe
        End Get
        Set(value As String)
            m_Summe = value
            OnPropertyChanged("Summe")
        End Set
    End Property

    Public Property Years() As Dictionary(Of Integer, String)
        Get
            Return m_Years
        End Get
        Set(value As Dictionary(Of Integer, String))
            m_Years = value
            OnPropertyChanged("Years")
        End Set
    End Property

    ''' <summary>
    ''' Edit and View need no action here; any other command stops early when nothing is selected.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As Framework.Core.Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit"

            Case "TORRANOR_Object_View"

            Case Else
                If m_SelectedElement Is Nothing Then Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Key 0 with the label "Alle Jahre" is placed first and means no year filter; the other keys
    ''' are the configured years, each shown as its own number.
    ''' </summary>
    Private Sub LoadYears()
        Dim m_Year As New Dictionary(Of Integer, String)
        Dim lst As List(Of Integer) = DBLayerSchilder.SelectYearConfigs(m_ds)
        m_Year.Add(0, "Alle Jahre")

        For Each item As Integer In lst
            m_Year.Add(item, CStr(item))
        Next
        Years = m_Year
        ' Selecting the first entry, key 0, also triggers FilterDataGrid and starts the view
        ' without a year filter.
        SelctedYear = Years.ElementAt(0)
    End Sub

    Private Sub LoadListe()
        m_RejectEvents = True
        Dim dtListe As DataTable = DBLayerSchilder.SelectVerrechnungsliste(m_ds)
        ' Adds the records not yet billed for every configured year, so the list shows billed and
        ' open items together.
        Dim dtNichtVerrechnet As DataTable = DBLayerSchilder.SelectNichtVerrechnet(m_ds, DBLayerSchilder.SelectYearConfigs(m_ds))
        ' Merges only when both tables exist. The sort below still expects dtListe itself to be
        ' present.
        If dtListe IsNot Nothing And dtNichtVerrechnet IsNot Nothing Then
            dtListe.Merge(dtNichtVerrechnet)
        End If


        ' Sorting the DefaultView alone does not reorder the rows; the ToTable call below copies
        ' them in this order, newest year first and then by name.
        dtListe.DefaultView.Sort = "Jahr desc, Bestandnehmer"


        If dtListe.Columns.Contains("Adresse") Then dtListe.Columns.Remove("Adresse")
        If dtListe.Columns.Contains("RechnungsID") Then dtListe.Columns.Remove("RechnungsID")

        Liste = dtListe.DefaultView.ToTable
        ' The copy is taken after sorting and column removal, so filtered tables keep the same
        ' order and columns.
        m_FullList = m_Liste.Copy
        m_RejectEvents = False
        FilterDataGrid()
    End Sub

    ''' <summary>
    ''' Inserts a row with number 0 at the top as the choice for all Bestandnehmer, then selects it
    ''' so that no Bestandnehmer filter applies.
    ''' </summary>
    Private Sub LoadBestandnehmer()
        Dim dtBestandnehmer As DataTable = DBLayerSchilder.SelectBestandnehmer(m_ds)
        Dim nr As DataRow = dtBestandnehmer.NewRow
        nr.Item("Nummer") = 0
        nr.Item("Name") = "Alle Bestandnehmer"
        dtBestandnehmer.Rows.InsertAt(nr, 0)
        Bestandnehmer = dtBestandnehmer.DefaultView
        ' The integer 0 becomes the string "0", which FilterDataGrid reads as no filter.
        SelectedBestandnehmer = 0
    End Sub

    ''' <summary>
    ''' Builds a DataView RowFilter from the active filters, each added with a leading " and ". With
    ''' NichtVerbucht on and Bestandnehmer "7" the string is " and VERBUCHT is NULL and
    ''' BestandnehmerID = '7'". If Verrechnet and NichtVerrechnet are both on, the two conditions
    ''' cancel out and no rows remain.
    ''' </summary>
    Private Sub FilterDataGrid()
        Dim filter As String = ""
        If NichtVerbucht = True Then filter = filter & " and VERBUCHT is NULL"
        If NichtVerrechnet = True Then filter = filter & " and Erstellt is NULL"
        If Verrechnet = True Then filter = filter & " and Erstellt is not NULL"
        ' The date is inserted with its default string conversion, so the comparison depends on
        ' the current culture's date format.
        If CreateDate IsNot Nothing Then filter = filter & " and Erstellt = '" & CreateDate.Value & "'"
        If SelctedYear.Key <> 0 Then filter = filter & " and Jahr = '" & CStr(SelctedYear.Key) & "'"
        If CDbl(SelectedBestandnehmer) <> 0 Then filter = filter & " and BestandnehmerID = '" & SelectedBestandnehmer & "'"
        ' TrimStart drops every leading space, "a", "n" or "d" character, not the literal prefix,
        ' so a condition added here must not start with one of those characters.
        filter = filter.TrimStart(" and ".ToCharArray())
        Dim dv As DataView = m_FullList.DefaultView
        dv.RowFilter = filter
        ' ToTable on a view of the full copy yields only the matching rows, and assigning Liste
        ' also refreshes Summe.
        Liste = dv.ToTable
    End Sub

    ''' <summary>
    ''' Adds up the Summe values of the displayed rows, skipping DBNull, and rounds the result to
    ''' two decimals; any error while summing is ignored and the partial total is returned.
    ''' </summary>
    Public Function CalcSumme() As Double
        Dim ergebnis As Double = 0
        Try
            If Liste IsNot Nothing Then
                For Each dr As DataRow In Liste.Rows
                    If Not IsDBNull(dr("Summe")) Then
                        ergebnis += dr("Summe")
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        Return Math.Round(ergebnis, 2)
    End Function

    ''' <summary>
    ''' Passing nr 0 fetches the next number for the year from the database. Both placeholders are
    ''' then replaced, so the formula "R-{NR}-{JAHR}" with nr 17 gives "R-17-" followed by the year,
    ''' and the pair returned holds 17 and that text.
    ''' </summary>
    Public Function GenerateRechnungsnummer(formel As String, year As Integer, Optional nr As Integer = 0) As KeyValuePair(Of Integer, String)
        If nr = 0 Then nr = DBLayerSchilder.SelectNewRechnungsNr(m_ds, year)
        Return New KeyValuePair(Of Integer, String)(nr, formel.Replace("{NR}", nr).Replace("{JAHR}", year))
    End Function

    ''' <summary>
    ''' When no formula is passed, the first configured RECHNUNGSNRFORMEL for the type and year is
    ''' used; with no configuration the method returns False before touching the database.
    ''' </summary>
    Public Function RechnungErstellen(year As Integer, typ As Integer, Optional rechNrFormel As String = "") As Boolean
        If rechNrFormel = "" Then
            Dim schilderTypConf As DataTable = DBLayerSchilder.SelectSchilderTypenConfig(m_ds, typ, year)
            If schilderTypConf IsNot Nothing Then
                If schilderTypConf.Rows.Count > 0 Then
                    rechNrFormel = schilderTypConf.Rows(0).Item("RECHNUNGSNRFORMEL")
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If
        Dim rechNr As KeyValuePair(Of Integer, String) = GenerateRechnungsnummer(rechNrFormel, year)
        Dim verrSchildList As DataTable = DBLayerSchilder.SelectVerrechungsSchilder(m_ds, year, typ)

        ' Rows are grouped by runs of consecutive rows with the same BESTANDNEHMER and TYP, so one
        ' invoice is written per run, and the grouping depends on the order in which
        ' SelectVerrechungsSchilder returns the rows.
        If verrSchildList IsNot Nothing AndAlso verrSchildList.Rows.Count > 0 Then
            ' "$LEER$" marks that no group has started, so the first row only fixes the current
            ' Bestandnehmer and does not close a group.
            Dim curBestandnehmer As String = "$LEER$"
            Dim curTyp As Integer = 0
            Dim empty As Boolean = False
            Dim rechId As Integer = DBLayerSchilder.SelectNewRechnungsID(m_ds, False)
            For Each dr As DataRow In verrSchildList.Rows
                If curBestandnehmer = "$LEER$" Then
                    curBestandnehmer = dr("BESTANDNEHMER").ToString
                End If
                If curTyp = 0 Then
                    curTyp = CInt(dr("TYP"))
                End If
                ' When either key changes, the previous group's invoice is written with its own
                ' number, and a fresh number and ID are fetched for the group that starts with
                ' this row.
                If curBestandnehmer <> dr("BESTANDNEHMER").ToString Or curTyp <> dr("TYP") Then
                    DBLayerSchilder.InsertRechnung(m_ds, rechNr.Value, year, "", rechNr.Key, curBestandnehmer)
                    empty = False
                    curBestandnehmer = dr("BESTANDNEHMER").ToString
                    curTyp = CInt(dr("TYP"))
                    rechNr = GenerateRechnungsnummer(rechNrFormel, year)
                    rechId = DBLayerSchilder.SelectNewRechnungsID(m_ds, False)
                End If
                ' Set after each processed row, so the group still open after the loop is written
                ' below.
                empty = True

                Dim d1 As Date
                Dim d2 As Date
                ' A missing start or end falls back to a fixed early or late year, which turns an
                ' open period into a full year at that end.
                If IsDBNull(dr("LZ_Von")) Then
                    d1 = New Date(CInt("1990"), 1, 1)
                Else
                    d1 = CDate(dr("LZ_Von"))
                End If
                If IsDBNull(dr("LZ_Bis")) Then
                    d2 = New Date(CInt("2999"), 12, 31)
                Else
                    d2 = CDate(dr("LZ_Bis"))
                End If

                ' The default of months 1 to 12 also stays in place when none of the four year
                ' cases below applies.
                Dim von As Integer = 1
                Dim bis As Integer = 12

                If d1.Year = year And d2.Year = year Then
                    von = d1.Month
                    bis = d2.Month
                End If

                If d1.Year = year And d2.Year > year Then
                    von = d1.Month
                    bis = 12
                End If

                If d1.Year < year And d2.Year = year Then
                    von = 1
                    bis = d2.Month
                End If

                If d1.Year < year And d2.Year > year Then
                    von = 1
                    bis = 12
                End If

                ' Prorates the yearly cost by the number of billed months, counting both ends. A
                ' period that starts in April of the billing year and has no end gives von 4 and
                ' bis 12, so a cost of 120 becomes 90.
                dr.Item("kosten") = (dr.Item("kosten") / 12) * (bis - von + 1)


                ' Reads back the prorated value written above; DataRow column lookup ignores case,
                ' so "KOSTEN" and "kosten" name the same column.
                DBLayerSchilder.InsertVerRechnung(m_ds, rechId, dr.Item("UID"), False, dr("KOSTEN"), year)
            Next
            ' Writes the invoice for the last group, which the loop itself never closes.
            If empty Then
                DBLayerSchilder.InsertRechnung(m_ds, rechNr.Value, year, "", rechNr.Key, curBestandnehmer)
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Stops at the first sign type with no configuration rows for the year, warns the user with
    ''' that type's name, and opens the type configuration for that type ID. Returns False on a
    ''' missing configuration or on any exception, so the caller skips billing.
    ''' </summary>
    Private Function CheckConfig(schildTypes As DataTable, year As Integer)
        Dim isOk As Boolean = True
        Try
            Dim typID As Integer = 0
            Dim errmsg As String = "Die Verrechnung wurde abgebrochen!"
            For Each row As DataRow In schildTypes.Rows
                typID = CInt(row.Item("ID"))
                Dim rate As DataTable = DBLayerSchilder.SelectSchildTypKonfig(m_ds, typID, year)
                If rate IsNot Nothing Then
                    If rate.Rows.Count = 0 Then
                        isOk = False
                    End If
                Else
                    isOk = False
                End If
                If Not isOk Then
                    errmsg &= vbNewLine & "Es wurde keine Konfiguration für den Schildtyp """ & row.Item("NAME") & """ im Jahr " & year & " gefunden."
                    Exit For
                End If
            Next
            If Not isOk Then
                ISH.LogHandler.ShowWarn(GetType(VerrechnungslisteViewModel), errmsg, "Verrechnen...", Nothing)
                m_AppSpace.GetCommand(Commands.TORRANOR_SchildTypConfig).Execute(typID)
            End If
        Catch ex As Exception
            isOk = False
            ISH.LogHandler.ShowError(GetType(VerrechnungslisteViewModel), ex.ToString, "Verrechnen...", ex)
        End Try
        Return isOk
    End Function

    Public Sub DeleteRechung(rechungsNummer As String, jahr As Integer)
        DBLayerSchilder.DeleteVerrechung(m_ds, jahr, rechungsNummer)
    End Sub

#End Region

#Region "Commands"

    Private m_CommandRefresh As New DelegateCommand(Of Object)(AddressOf OnRefresh, AddressOf OnCanRefresh)
    ReadOnly Property CommandRefresh() As DelegateCommand(Of Object)
        Get
            Return m_CommandRefresh
        End Get
    End Property
    ''' <summary>
    ''' LoadListe already applies the filters, and the second FilterDataGrid call applies them again
    ''' to the reloaded copy.
    ''' </summary>
    Private Sub OnRefresh(param As Object)
        LoadListe()
        FilterDataGrid()
    End Sub
    Private Function OnCanRefresh(param As Object) As Boolean
        Return True
    End Function

    Private m_CommandVerrechnen As New DelegateCommand(Of Object)(AddressOf OnVerrechnen, AddressOf OnCanVerrechnen)
    ReadOnly Property CommandVerrechnen() As DelegateCommand(Of Object)
        Get
            Return m_CommandVerrechnen
        End Get
    End Property
    ''' <summary>
    ''' The dialog starts at the current year. Billing runs only after the configuration check
    ''' passes for all returned types, and then invoices are created type by type.
    ''' </summary>
    Private Sub OnVerrechnen(param As Object)
        Try
            Dim fVr As New dVerrechnen
            fVr.Year = Now.Year()
            If fVr.ShowDialog() = DialogResult.OK Then

                Dim schilderTypes As DataTable = DBLayerSchilder.SelectSchilderTypen(m_ds, True)
                If CheckConfig(schilderTypes, fVr.Year) Then
                    For Each row As DataRow In schilderTypes.Rows
                        RechnungErstellen(fVr.Year, CInt(row.Item("ID")), "")
                    Next
                    MsgBox("Schilder erfolgreich verrechnet!", vbOKOnly + vbInformation, "Verrechnen ...")
                    LoadListe()
                End If
            End If
            fVr.Dispose()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(VerrechnungslisteViewModel), "Fehler beim Verrechnen." & vbNewLine & ex.ToString, "Verrechnen...", ex)
        End Try
    End Sub
    Private Function OnCanVerrechnen(param As Object) As Boolean
        Return True
    End Function

    Private m_CommandYearDelete As New DelegateCommand(Of Object)(AddressOf OnYearDelete, AddressOf OnCanYearDelete)
    ReadOnly Property CommandYearDelete() As DelegateCommand(Of Object)
        Get
            Return m_CommandYearDelete
        End Get
    End Property
    ''' <summary>
    ''' Asks for the year and then for a second confirmation before deleting that year's billing and
    ''' reloading the list.
    ''' </summary>
    Private Sub OnYearDelete(param As Object)
        Try
            Dim fVr As New dVerrechnen
            fVr.Text = "löschen ..."
            fVr.Year = Now.Year()
            If fVr.ShowDialog() = DialogResult.OK Then
                If MsgBox("Möchten Sie die Verrechnung für das Jahr " & CStr(fVr.Year) & " wirklich löschen?", vbYesNo, "löschen ...") = MsgBoxResult.Yes Then
                    DBLayerSchilder.DeleteVerrechung(m_ds, fVr.Year, "")
                    MsgBox("Verrechnung erfolgreich gelöscht!", vbInformation + vbOKOnly, "Löschen ...")
                    LoadListe()
                End If
            End If
            fVr.Dispose()
        Catch ex As Exception
            MsgBox("Fehler beim Löschen der Verrechnung!" & vbNewLine & ex.ToString, vbExclamation + vbOKOnly, "Löschen ...")
        End Try
    End Sub
    Private Function OnCanYearDelete(param As Object) As Boolean
        Return True
    End Function

    Private m_CommandVerbuchen As New DelegateCommand(Of Object)(AddressOf OnVerbuchen, AddressOf OnCanVerbuchen)
    ReadOnly Property CommandVerbuchen() As DelegateCommand(Of Object)
        Get
            Return m_CommandVerbuchen
        End Get
    End Property
    ''' <summary>
    ''' Posting also requires a complete configuration for the chosen year. Verbuchen returns text:
    ''' "true" in any letter case means success, and any other text is shown to the user in the
    ''' failure message.
    ''' </summary>
    Private Sub OnVerbuchen(param As Object)
        Try
            Dim fVr As New dVerrechnen
            fVr.Year = Now.Year()
            If fVr.ShowDialog() = DialogResult.OK Then

                Dim schilderTypes As DataTable = DBLayerSchilder.SelectSchilderTypen(m_ds, True)
                If CheckConfig(schilderTypes, fVr.Year) Then
                    Dim istVerbucht As String = DBLayerSchilder.Verbuchen(m_ds, fVr.Year)
                    If istVerbucht.ToLower = "true" Then
                        MsgBox("Verrechnungen erfolgreich verbucht!", vbOKOnly + vbInformation, "Verbuchen...")
                        LoadListe()
                    Else
                        MsgBox("Die Verrechnungen wurden nicht erfolgreich verbucht!" & vbNewLine & istVerbucht, vbOKOnly + vbInformation, "Verbuchen...")
                    End If
                End If
            End If
            fVr.Dispose()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(VerrechnungslisteViewModel), "Fehler beim Verbuchen." & vbNewLine & ex.ToString, ex)
        End Try
    End Sub
    Private Function OnCanVerbuchen(param As Object) As Boolean
        Return True
    End Function

#End Region

End Class
