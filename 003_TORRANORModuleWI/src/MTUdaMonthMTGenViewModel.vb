' Backs a dialog that turns the rows due in a chosen month under one element's HID into a
' three-level tree of orders. OnOK starts GenerateATV on a background task through TaskHelper.
' GenerateATV reads and writes through the shared data source m_ds and reports progress through
' the status properties. GenerateATVCompleted then clears those properties and closes the dialog
' with OK, while OnAbort cancels the task and closes it as cancelled. HID, MTDefUid and
' SelectedDate must be set before OnOK, because the background work reads them as they stand when
' it runs.
Imports System.Threading
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports TORRANOR.Framework.Core.UserControlModels
Imports ISH.BLL
Imports ISH.PlugInLib
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports System.Data.Common
Imports ISH.XMLStructure

Public Class MTUdaMonthMTGenViewModel
    Inherits DialogViewModel
#Region "Members"
    Public Property CommandOK As DelegateCommand(Of Object)
    Public Property CommandAbort As DelegateCommand(Of Object)
    Public Property CommandEditReferenceFilter As DelegateCommand(Of Object)


    Public Property Months As DataView

    Public Property SelectedMonth As Integer

    Public Property SelectedDate As Date

    Public Property MTDefUid As Guid

    ''' <summary>
    ''' Root element for the run: its descendants are queried, and the new instance and the main
    ''' order are assigned to it.
    ''' </summary>
    Public Property HID As String

    Private m_TaskQueryMaintainNodes As TaskHelper(Of Object)

    ''' <summary>
    ''' Counter that MTMehrfachImMonat increments for each qualifying row; it is kept on the
    ''' instance and is not reset between runs.
    ''' </summary>
    Private m_GroupCnt As Integer = 0

#End Region

#Region "Instance"

    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' Defaults to the first day of the next month; AddMonths rolls the year over, so any day
        ' in December gives January 1 of the following year.
        Dim actMonth As Date
        actMonth = Date.Now.AddMonths(1)
        Me.SelectedDate = New Date(actMonth.Year, actMonth.Month, 1)

        CommandOK = New DelegateCommand(Of Object)(AddressOf OnOK)
        CommandAbort = New DelegateCommand(Of Object)(AddressOf OnAbort)
    End Sub

#End Region

#Region "Properties"

    ' Editing options UI
    Private m_StatusInfo As String
    ''' <summary>
    ''' These status properties are written by GenerateATV while it runs and reset by
    ''' GenerateATVCompleted; each setter raises a change notification so bindings refresh.
    ''' </summary>
    Public Property StatusInfo() As String
        Get
            Return m_StatusInfo
        End Get
        Set(value As String)
            m_StatusInfo = value
            OnPropertyChanged("StatusInfo")
        End Set
    End Property

    Private m_StatusProgress As Integer
    Public Property StatusProgress() As Integer
        Get
            Return m_StatusProgress
        End Get
        Set(value As Integer)
            m_StatusProgress = value
            OnPropertyChanged("StatusProgress")
        End Set
    End Property

    Private m_WorkInProgress As Boolean
    Public Property WorkInProgress() As Boolean
        Get
            Return m_WorkInProgress
        End Get
        Set(value As Boolean)
            m_WorkInProgress = value
            OnPropertyChanged("WorkInProgress")
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' A second OK while WorkInProgress is true is ignored; otherwise any earlier task is cancelled
    ''' before a new one starts, so only one generation runs per dialog.
    ''' </summary>
    Private Sub OnOK(param As Object)
        If WorkInProgress Then
            Return
        End If
        If (m_TaskQueryMaintainNodes IsNot Nothing) Then
            m_TaskQueryMaintainNodes.Cancel()
        End If
        m_TaskQueryMaintainNodes = TaskHelper(Of Object).Create(AddressOf GenerateATV, AddressOf GenerateATVCompleted)
        WorkInProgress = True
    End Sub
    ''' <summary>
    ''' Cancelling makes the token check inside GenerateATV's group loop throw at the start of its
    ''' next group, and the dialog is closed as cancelled at once without waiting.
    ''' </summary>
    Private Sub OnAbort(param As Object)
        If (m_TaskQueryMaintainNodes IsNot Nothing) Then
            m_TaskQueryMaintainNodes.Cancel()
        End If
        WorkInProgress = False
        RaiseCancelEvent(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Either refuses because a live order already exists for the month, or builds the tree: a main
    ''' order, one child per group of rows, and one grandchild per row. Every failure, cancellation
    ''' included, is caught here, so the method always returns Nothing.
    ''' </summary>
    Private Function GenerateATV(token As CancellationToken) As Object
        Dim auftragMain As DataRow = Nothing
        Dim userID As Integer = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
        Try
            Dim sql As String
            ' The list function returns rows between @datefrom and @dateto under @parenthid. Each
            ' row is joined to a PIDX entry at level 3 whose HID equals the row's INS_HID or is a
            ' prefix of it followed by a dash, and is also joined to the parent of its PIDX_HID.
            sql = "select "
            sql &= "pidx_anl.NAME as NAME_ANLAGE, pidx_anl.HID as HID_ANLAGE," & vbCrLf
            sql &= "pidx_par.NAME as ParentName," & vbCrLf
            sql &= "* " & vbCrLf
            sql &= "from [ISH_TORRANOR].[fnGet_MTList_Continued](@datefrom , @dateto ,@parenthid) as mt" & vbCrLf
            sql &= "Left Join" & vbCrLf
            sql &= "(" & vbCrLf
            sql &= vbTab & "select hid,name from ISH_TORRANOR.PIDX where HID like 'lwia-%' and INTEND = 3" & vbCrLf
            sql &= ") as pidx_anl on (mt.INS_HID like pidx_anl.HID + '-%' or mt.INS_HID = pidx_anl.HID)" & vbCrLf
            sql &= "left join ISH_TORRANOR.PIDX as pidx_par on ISH_TORRANOR.GetHIDParent(mt.PIDX_HID)=pidx_par.HID" & vbCrLf
            ' Requiring pidx_anl.hid makes the left join act as a filter, so rows with no matching
            ' level-3 entry are dropped, as are rows in the excluded category.
            sql &= "WHERE pidx_anl.hid is not null and mt.category not in ('Fremdfirma')"

            DBLayerWI.SelectMaintainDefinition(m_ds, MTDefUid)
            Dim dtAssigns As DataTable = DBLayerWI.SelectDefinitionAssigns(m_ds, MTDefUid)
            ' Covers the whole selected month; for a 30-day month dateTo is day 30 at 23:59:59.
            Dim dateFrom As New Date(SelectedDate.Year, SelectedDate.Month, 1, 0, 0, 0)
            Dim dateTo As New Date(SelectedDate.Year, SelectedDate.Month, Date.DaysInMonth(SelectedDate.Year, SelectedDate.Month), 23, 59, 59)
            Dim assignKey As String = "WI_MTUDA_INSID"
            Dim assignUid As Guid

            ' Only the first assign row is used; with no assigns, assignUid keeps its default
            ' value and is still passed on below.
            If dtAssigns IsNot Nothing AndAlso dtAssigns.Rows.Count > 0 Then
                assignUid = CType(dtAssigns.AsEnumerable().ElementAtOrDefault(0)("ASSIGN_UID"), Guid)
            End If

            Dim auftragNr As String = String.Empty
            ' Duplicate check: among instances in state 90, those dated at midnight on day 1 of
            ' the month are looked up against order assignments under assignKey, the same key that
            ' AssignHID writes for the new instance further down.
            Dim dtInstances As DataTable = DBLayerWI.SelectMaintainInstances(m_ds, HID, assignUid, CType(90, MTStates), False, False, False)
            If dtInstances.Rows.Count > 0 Then
                ' Builds a 14-digit timestamp; with SelectedDate on day 1, as the constructor sets
                ' it, this matches instances created at dateFrom.
                Dim rowsMonth As DataRow() = dtInstances.Select("INS_DATEMT='" & SelectedDate.ToString("yyyyMMdd") & "000000'")
                For i As Integer = 0 To rowsMonth.Length - 1
                    Dim insID As String = CStr(rowsMonth(i)("INS_ID"))
                    Dim rowsAssign As DataRow() = FMAuftragsverwaltung.GetAssigns(m_ds, HID, String.Empty).Select("key='" & assignKey & "' AND value='" & insID & "'")
                    If rowsAssign.Length > 0 Then
                        Dim auftrag As DataRowView = FMAuftragsverwaltung.GetAuftragFromID(m_ds, CInt(rowsAssign(0)("AuftragID")))
                        ' Orders with status 70 or 700 do not block regeneration; 70 is also the
                        ' value the Catch block writes when a run fails.
                        Select Case CInt(auftrag("StatusNum"))
                            Case 70, 700
                                Continue For
                        End Select
                        auftragNr = CStr(auftrag("Auftragsnummer"))
                        Exit For
                    End If
                Next
            End If

            ' A non-empty order number means a blocking order exists, so nothing is written.
            If auftragNr <> String.Empty Then
                MsgBox("Auftrag (" & auftragNr & ") ist bereits vorhanden und kann nicht neu erstellt werden!" & vbCrLf & "Bitte löschen Sie zuerst den Auftrag.", MsgBoxStyle.Exclamation, "Aufträge erstellen...")
            Else
                StatusInfo = "Daten werden abgefragt..."
                Dim params As New List(Of DbParameter)
                params.Add(m_ds.GetNewParameter("@datefrom", dateFrom))
                params.Add(m_ds.GetNewParameter("@dateto", dateTo))
                ' LIKE pattern selecting everything below HID, not HID itself.
                params.Add(m_ds.GetNewParameter("@parenthid", HID & "-%"))
                Dim dtMT As DataTable = m_ds.RunQueryTimeOut(sql, 600, params.ToArray())

                ' A marker instance is inserted at dateFrom and immediately closed; its ID is what
                ' later runs find through assignKey.
                Dim newInsID As Integer = DBLayerWI.InsertMaintainInstance(m_ds, assignUid, HID, dateFrom, dateFrom, dateFrom, String.Empty, String.Empty, "", 0, "MTUDA", String.Empty, 0)
                DBLayerWI.CloseMaintainInstance(m_ds, newInsID, False, dateFrom)

                ' The main order is saved before any child so that its ID can serve as the parent
                ' of every group order.
                auftragMain = FMAuftragsverwaltung.GetNextAuftrag(m_ds)
                auftragMain("Kurztitel") = "Auftragsgenerierung " & SelectedDate.ToString("MMMM yyyy")
                auftragMain("Beginndatum") = dateFrom
                auftragMain("Auftraggeber") = ""
                auftragMain("Bearbeiter") = ""
                auftragMain("Kategorie") = 31
                auftragMain("StatusNum") = 10
                auftragMain("Bereich") = 5
                auftragMain("EditID") = 48
                FMAuftragsverwaltung.SaveAuftragIgnorePM(m_ds, auftragMain, userID)
                FMAuftragsverwaltung.AssignHID(m_ds, CInt(auftragMain("ID")), HID, assignKey, newInsID.ToString())

                ' Expression column that is true for each row whose NAME equals the fixed text,
                ' evaluated by the DataTable itself.
                dtMT.Columns.Add("MT_TGL", GetType(Boolean), "NAME='TGL. KONTROLLEN'")

                ' Rows are grouped by daily flag, MTMehrfachImMonat result, PIDX entry and
                ' category. Daily rows are further split by INS_ID, so each daily instance gets
                ' its own group, and rows given a fresh counter value also stand alone. ToList
                ' runs the query once, calling MTMehrfachImMonat once per row.
                Dim groups = (From row As DataRow In dtMT.Rows
                              Group By Taeglich = CBool(row("MT_TGL")),
                                       mehrfachImMonat = MTMehrfachImMonat(row),
                                       AnlageHID = row("HID_ANLAGE").ToString(),
                                       SubGroupTGL = If(CBool(row("MT_TGL")), CInt(row("INS_ID")), -1),
                                       Gewerk = row("CATEGORY").ToString()
                              Into rows = Group).ToList()

                For idx As Integer = 0 To groups.Count - 1
                    StatusInfo = "Auftrag " & (idx + 1).ToString() & " von " & CStr(groups.Count) & " wird erstellt."
                    ' Progress is measured before each group, so with 8 groups idx 2 gives 25 and
                    ' the last group shows 88; it never reaches 100.
                    StatusProgress = CInt(idx / groups.Count * 100)
                    ' Throws OperationCanceledException, which the Catch below handles like any
                    ' other error.
                    token.ThrowIfCancellationRequested()

                    Dim grp = groups(idx)
                    Dim anlage As PIDXEntry = DataElements.SelectElement(m_ds, New TORRANOR.Framework.Core.HID(grp.AnlageHID), "")
                    Dim anlageRow As DataRow = DataElements.SelectFullElement(m_ds, anlage)

                    ' One child order per group, linked to the main order both through the
                    ' creation call and through ParentID.
                    Dim auftragAnlage As DataRow = FMAuftragsverwaltung.GetNextAuftrag(m_ds, Nothing, Nothing, Nothing, DirectCast(auftragMain("ID"), Integer?))
                    auftragAnlage("Kurztitel") = anlage.Name
                    auftragAnlage("Anlage") = anlageRow("ELEM_BEZ_KURZ").ToString()
                    auftragAnlage("Organisationseinheit") = grp.Gewerk
                    auftragAnlage("InterneVerrechnung") = grp.Taeglich
                    auftragAnlage("ParentID") = auftragMain("ID")
                    auftragAnlage("Beginndatum") = dateFrom
                    auftragAnlage("Auftraggeber") = "notDefined"
                    auftragAnlage("Bearbeiter") = "notDefined"
                    auftragAnlage("Kategorie") = 31
                    auftragAnlage("StatusNum") = 10
                    auftragAnlage("Bereich") = 5
                    auftragAnlage("EditID") = 49
                    FMAuftragsverwaltung.SaveAuftragIgnorePM(m_ds, auftragAnlage, userID)

                    For Each mtRow As DataRow In grp.rows
                        ' One grandchild per row, hanging under the group's order.
                        Dim auftragMT As DataRow = FMAuftragsverwaltung.GetNextAuftrag(m_ds, Nothing, Nothing, Nothing, DirectCast(auftragAnlage("ID"), Integer?))
                        auftragMT("Langtitel") = mtRow("DESCRIPTION").ToString()
                        auftragMT("Kurztitel") = mtRow("NUMBER").ToString()
                        auftragMT("Bemerkung") = mtRow("PIDX_NAME").ToString()
                        Dim pidxHID As New TORRANOR.Framework.Core.HID(mtRow("PIDX_HID").ToString())
                        auftragMT("Anlage") = TORRANOR.Framework.Core.HID.GetHIDPart(CStr(pidxHID), pidxHID.Level)
                        Dim dateMT As Date = FMCommon.FromX14Date(mtRow("INS_DATEMT").ToString())
                        ' Keeps the day of the row's date but moves it into the selected month; a
                        ' row dated on the 17th starts on the 17th of the selected month.
                        auftragMT("Beginndatum") = New Date(SelectedDate.Year, SelectedDate.Month, dateMT.Day)
                        auftragMT("TechBemerkung") = mtRow("INTERVALL").ToString() & " " & mtRow("ITYPE_INTERVALLNAME").ToString()
                        auftragMT("VergabeTyp") = mtRow("ParentName")
                        auftragMT("Projekt") = pidxHID.Parent.Part
                        auftragMT("ParentID") = auftragAnlage("ID")
                        auftragMT("Auftraggeber") = "notDefined"
                        auftragMT("Bearbeiter") = "notDefined"
                        auftragMT("Kategorie") = 31
                        auftragMT("StatusNum") = 10
                        auftragMT("Bereich") = 5
                        auftragMT("EditID") = 51
                        FMAuftragsverwaltung.SaveAuftragIgnorePM(m_ds, auftragMT, userID)
                        ' Links the grandchild to the row's PIDX HID under the ASSIGN_UID key.
                        FMAuftragsverwaltung.AssignHID(m_ds, CInt(auftragMT("ID")), pidxHID.ToString(), "ASSIGN_UID", mtRow("ASSIGN_UID").ToString())
                    Next
                Next

                ' The commit happens only after every order in the tree has been saved; an
                ' exception before this point skips it.
                m_ds.CommitTransaction()
                MsgBox("Aufträge wurden erfolgreich generiert.", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            ' On failure or cancellation the main order, if already created, is saved with status
            ' 70, which lets a later run pass the duplicate check.
            If auftragMain IsNot Nothing Then
                auftragMain("StatusNum") = 70
                FMAuftragsverwaltung.SaveAuftragIgnorePM(m_ds, auftragMain, userID)
            End If
            ISH.LogHandler.ShowError(GetType(MTUdaMonthMTGenViewModel), "Fehler beim generieren der Aufträge." & vbCrLf & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs after GenerateATV whatever its outcome, clears the status display and closes the dialog
    ''' with an OK result.
    ''' </summary>
    Private Function GenerateATVCompleted(task As Task(Of Object)) As Object
        StatusInfo = ""
        StatusProgress = 0
        WorkInProgress = False
        m_CloseOnOK = True
        m_DialogResult = True
        RaiseOKEvent(Me, EventArgs.Empty)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a new counter value for rows whose interval type is 101 with an interval below 4,
    ''' and 0 for every other row. With the counter at 3, type 101 with interval 2 returns 4 and
    ''' forms its own group; interval 4 or type 150 returns 0 and groups normally.
    ''' </summary>
    Private Function MTMehrfachImMonat(row As DataRow) As Integer
        Dim intervallTypeID As Integer = CInt(row("INTERVALL_TYPE_ID"))
        Dim intervall As Integer = CInt(row("INTERVALL"))
        If intervallTypeID < 102 Then
            If intervallTypeID = 101 And intervall < 4 Then
                m_GroupCnt += 1
                Return m_GroupCnt
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function
#End Region

End Class
