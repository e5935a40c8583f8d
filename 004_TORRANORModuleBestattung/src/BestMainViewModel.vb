' Backs a person list view. It loads person rows with their grave assignments into a DataView,
' filters and sorts that view, and exposes Prism DelegateCommands that create, save, reject and
' delete persons, assign persons to or remove them from graves selected in the current graph
' document, open editing dialogs and show reports. The constructor wires the commands and calls
' QueryPersons, which fills Persons; saving calls ReloadPersons, which queries again and reselects
' the same UID. The assign, delete-assign and tree CanExecute handlers refresh m_Graves from the
' graph selection, and their execute handlers then read that list. Changing FilterText restarts a
' 500 ms one-shot timer whose handler asks a listener for a Dispatcher and runs Filter on it.
Imports ISH.XMLStructure.XMLDocument
Imports TORRANOR.Framework
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.DataElements
Imports Microsoft.Practices.Prism.Events
Imports System.Threading
Imports ISH.ISH2DEngine
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports ISH.XMLStructure
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows
Imports System.Windows.Threading
Imports System.Globalization
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Commands
Imports ISH.BLL.QueryEx

''' <summary>
''' Implements INotifyPropertyChanged so the bound view sees when Persons, SelectedPerson or the
''' filter properties are replaced; the shared members are read without an instance.
''' </summary>
Public Class BestMainViewModel
	Implements INotifyPropertyChanged

	'Shared members
	Public Shared Kunde As RKVKunde = If(ISH.PropertyService.Get(Of String)("RKVView.Costumer", String.Empty).Contains("Albezo"), RKVKunde.Albezo, RKVKunde.Amt_Selratro)
  ''' <summary>
  ''' Backing field for PaintGraves; being shared, one value holds for all instances in the process.
  ''' </summary>
  Private Shared m_PaintGraves As Boolean = False

  Public Shared Property PaintGraves As Boolean
    Get
      Return m_PaintGraves
    End Get
    Set(value As Boolean)
      m_PaintGraves = value
    End Set
  End Property

  ''' <summary>
  ''' Values of Kunde. The shared field picks Albezo only when the RKVView.Costumer setting contains
  ''' that text, and Amt_Selratro otherwise, including when the setting is missing and the empty
  ''' default is used.
  ''' </summary>
  Public Enum RKVKunde As Integer
    Amt_Selratro = 0
    Albezo = 1
  End Enum

#Region "Declares"

	''' <summary>
	''' m_ds and the shared DS receive the same data source in the constructor; DS is shared, so the
	''' most recently constructed instance decides what the DS-based calls (the grave query, the
	''' Bestatter dialog) use.
	''' </summary>
	Private m_ds As ISHDataSource
  Friend Shared DS As ISHDataSource
	Private m_Container As IUnityContainer
	Private m_AppSpace As ApplicationSpace
	Private m_EventAggregator As IEventAggregator
  Private m_Id As String

	'Table of Persons binding in the datagrid...
	Private m_PersonTable As DataTable
  ''' <summary>
  ''' The view the grid binds to; QueryPersons replaces it on each load, Filter sets its RowFilter
  ''' and Sort sets its Sort.
  ''' </summary>
  Private m_Persons As DataView

	'Selected Person
	Private WithEvents m_SelectedPerson As DataRowView
	''' <summary>
	''' One-shot timer (AutoReset is set False in the constructor); each change to FilterText or
	''' FilterColumns stops and restarts it, so Filter runs only after 500 ms without further
	''' changes. Elapsed fires on a thread-pool thread, hence the Dispatcher hand-off in
	''' FilterTimerElapsed.
	''' </summary>
	Private WithEvents m_FilterTimer As New System.Timers.Timer(500) '500ms
	Private m_FilterText As String
	''' <summary>
	''' Column names that Filter combines with OR; with no columns the filter is cleared, whatever
	''' FilterText holds.
	''' </summary>
	Private m_FilterColumns As New List(Of String)

	''' <summary>
	''' RaiseCanExecuteChanged raises the event for only four of these commands: new, reject, save
	''' and delete person.
	''' </summary>
	Private m_CommandNewPerson As DelegateCommand(Of String)
	Private m_CommandSavePerson As DelegateCommand(Of DataRowView)
	Private m_CommandAssign As DelegateCommand(Of Object)
	Private m_CommandReject As DelegateCommand(Of DataRowView)
	Private m_CommandDeletePerson As DelegateCommand(Of DataRowView)
	Private m_CommandDeleteAssign As DelegateCommand(Of Object)
	Private m_CommandEditBestatter As DelegateCommand(Of Object)
	Private m_CommandEditTodesfaelle As DelegateCommand(Of Object)
	Private m_CommandEditTree As DelegateCommand(Of Object)
	''' <summary>
	''' Created without a CanExecute delegate, so Prism reports it as always executable.
	''' </summary>
	Private m_CommandReport As DelegateCommand(Of String)

	''' <summary>
	''' Graph nodes with GewerkID 500 or 502 from the current selection, rebuilt by
	''' GetGravesFromCurrentSelection; Nothing when there is no document or selection, which the
	''' CanExecute handlers check.
	''' </summary>
	Private m_Graves As List(Of ISHGBase)
	''' <summary>
	''' Fills the ZUW column from a person row after load, save, assign and delete-assign.
	''' </summary>
	Private m_HPTC As HID2PersonTypeConverter = New HID2PersonTypeConverter

  Private _Bestatter As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
  Private _Reports As New ObservableCollection(Of System.Windows.Controls.MenuItem)
#End Region 'Declares

#Region "Properties"

  ''' <summary>
  ''' The setter raises PropertyChanged so the grid rebinds when QueryPersons replaces the view.
  ''' </summary>
  Public Property Persons As DataView
    Get
      Return m_Persons
    End Get
    Set(value As DataView)
      m_Persons = value
      OnPropertyChanged("Persons")
    End Set
  End Property

  ''' <summary>
  ''' The setter raises no change notification, so a binding does not notice a replaced dictionary.
  ''' </summary>
  Public Property Bestatter As Dictionary(Of Integer, String)
    Get
      Return _Bestatter
    End Get
    Set(value As Dictionary(Of Integer, String))
      _Bestatter = value
    End Set
  End Property

  ''' <summary>
  ''' Assigning the WithEvents field moves the PropertyChanged subscription from the old row view to
  ''' the new one, so edits to the selected row reach m_SelectedPerson_PropertyChanged.
  ''' </summary>
  Public Property SelectedPerson As DataRowView
		Get
			Return m_SelectedPerson
		End Get
		Set(ByVal value As DataRowView)
			m_SelectedPerson = value
      OnPropertyChanged("SelectedPerson")
    End Set
	End Property

	Public ReadOnly Property CommandNewPerson As DelegateCommand(Of String)
		Get
			Return m_CommandNewPerson
		End Get
	End Property

	Public ReadOnly Property CommandSavePerson As DelegateCommand(Of DataRowView)
		Get
			Return m_CommandSavePerson
		End Get
	End Property

	Public ReadOnly Property CommandAssign As DelegateCommand(Of Object)
		Get
			Return m_CommandAssign
		End Get
	End Property

	Public ReadOnly Property CommandReject As DelegateCommand(Of DataRowView)
		Get
			Return m_CommandReject
		End Get
	End Property

	Public ReadOnly Property CommandDeletePerson As DelegateCommand(Of DataRowView)
		Get
			Return m_CommandDeletePerson
		End Get
	End Property

	Public ReadOnly Property CommandDeleteAssign As DelegateCommand(Of Object)
		Get
			Return m_CommandDeleteAssign
		End Get
	End Property

	Public ReadOnly Property CommandEditTree As DelegateCommand(Of Object)
		Get
			Return m_CommandEditTree
		End Get
  End Property

  Public ReadOnly Property CommandEditBestatter As DelegateCommand(Of Object)
    Get
      Return m_CommandEditBestatter
    End Get
  End Property

  Public ReadOnly Property CommandEditTodesfaelle As DelegateCommand(Of Object)
    Get
      Return m_CommandEditTodesfaelle
    End Get
  End Property

	Public ReadOnly Property CommandReport As DelegateCommand(Of String)
		Get
			Return m_CommandReport
		End Get
	End Property

  Public ReadOnly Property Reports As ObservableCollection(Of System.Windows.Controls.MenuItem)
    Get
      Return _Reports
    End Get
  End Property

#End Region 'Properties

#Region "Ctor"

	''' <summary>
	''' Stores the dependencies, sets the shared DS, creates the commands and loads the persons at
	''' once, so Persons is ready when the view binds, or Nothing after a load error.
	''' </summary>
	Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, dataSource As ISHDataSource)
		m_Id = Guid.NewGuid.ToString
		m_ds = dataSource
    DS = dataSource

		m_Container = container
		m_AppSpace = appSpace
		m_EventAggregator = eventaggregator
		' Without this the timer would keep firing every 500 ms instead of once per restart.
		m_FilterTimer.AutoReset = False

		m_CommandNewPerson = New DelegateCommand(Of String)(AddressOf OnNewPerson, AddressOf OnCanNewPerson)
		m_CommandSavePerson = New DelegateCommand(Of DataRowView)(AddressOf OnSavePerson, AddressOf OnCanSavePerson)
		m_CommandAssign = New DelegateCommand(Of Object)(AddressOf OnAssign, AddressOf OnCanAssign)
		m_CommandReject = New DelegateCommand(Of DataRowView)(AddressOf OnReject, AddressOf OnCanReject)
		m_CommandDeletePerson = New DelegateCommand(Of DataRowView)(AddressOf OnDeletePerson, AddressOf OnCanDeletePerson)
		m_CommandDeleteAssign = New DelegateCommand(Of Object)(AddressOf OnDeleteAssign, AddressOf OnCanDeleteAssign)
		m_CommandEditTree = New DelegateCommand(Of Object)(AddressOf OnEditTree, AddressOf OnCanEditTree)
    m_CommandEditBestatter = New DelegateCommand(Of Object)(AddressOf OnEditBestatter, AddressOf OnCanEditBestatter)
    m_CommandEditTodesfaelle = New DelegateCommand(Of Object)(AddressOf OnEditTodesfaelle, AddressOf OnCanEditTodesfaelle)

		m_CommandReport = New DelegateCommand(Of String)(AddressOf OnShowReport)

    QueryPersons()
  End Sub
#End Region 'Ctor

#Region "New Person"

  ''' <summary>
  ''' Loads the person rows, adds display columns and fills them from a grave query and the assign
  ''' table, then exposes a view that keeps one row per UID. On any exception, including during the
  ''' column additions, Persons becomes Nothing and the error is shown with the exception message.
  ''' </summary>
  Private Sub QueryPersons()
    'Erstelle die neue DataTable
    Try
      ' Rows of the person type; the grouping after the loop keeps one row per UID.
      m_PersonTable = DataElements.SelectAllFullElements(m_ds, m_AppSpace, DBLayer.PersonTypeID)

      ' Defaults for new rows; OnNewPerson also sets both values explicitly.
      m_PersonTable.Columns("PersType").DefaultValue = New Guid("00000000-0000-0000-0009-000000000100")
      m_PersonTable.Columns("Namenstafel").DefaultValue = False

#Region "Add Columns"
      ' Display columns that are not part of the element table: Restlaufzeit is typed TimeSpan and
      ' the others are string columns.
      m_PersonTable.Columns.Add("ZUW")
      m_PersonTable.Columns.Add("Kunde")
      m_PersonTable.Columns.Add("Interessent")
      m_PersonTable.Columns.Add("Bestatteter")
      m_PersonTable.Columns.Add("Grabnummer")
      m_PersonTable.Columns.Add("Restlaufzeit", GetType(TimeSpan))

#End Region 'Add Columns

#Region "Sub Queries"
      ' For each assignment with either of the two XIDs and a state other than 30 (a null state
      ' counts as 10), the columns come from the grabplatz row when id2 matches one, else from the
      ' grab row; ZUWEISUNGART records which one was used.
      Dim SQL As String = "select asg.id1 as hid,
						Case when grabplatz.rkv_id is null then grab.bereich else grabplatz.bereich end as bereich,
						case when grabplatz.rkv_id is null then grab.kategorie else grabplatz.kategorie end as kategorie,
						case when grabplatz.rkv_id is null then grab.nummer else grabplatz.nummer end as nummer,
						case when grabplatz.rkv_id is null then grab.art else grabplatz.art end as art,
						case when grabplatz.rkv_id is null then 'GRAB' else 'GRABPLATZ' end as ZUWEISUNGART
						from ish_torranor.PIDX_ASSIGNS asg
						left join rkv.QRR_GRAB grab on asg.id2 = grab.rkv_id
						left join rkv.QRR_GRABplatz grabplatz on asg.id2 = grabplatz.rkv_id
						where (asg.xid='00000000-0000-0000-0009-000000000060' or asg.xid='00000000-0000-0000-0009-000000000040') and isnull(asg.state, 10) <> 30"

      ' Runs through the shared DS rather than m_ds; both hold the data source passed to the
      ' latest constructor.
      Dim dtGraves As DataTable = DS.RunQuery(SQL)
      Dim dtAssigns As DataTable = DBLayer.SelectAllAssigns(m_ds)
#End Region 'Sub Queries 

      For Each per As DataRow In m_PersonTable.Rows
        per("ZUW") = m_HPTC.Convert(per, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
        Dim lGrabnummern As New List(Of String)
        Dim lGrabnummer As New List(Of String)
        ' Only the assigns whose HID column equals this person's HID; a person with no assigns
        ' skips this loop and leaves Kunde, Interessent, Bestatteter and Restlaufzeit empty.
        For Each _asg As DataRow In dtAssigns.Select("HID = '" & per("HID").ToString & "'")
          Dim xid As Guid = New Guid(_asg("XID").ToString)
          ' The description is built from all grave rows of the person's HID, not from the grave
          ' of the current assign, so each assign type receives the same text.
          Dim obj = GetGrabBeschreibung(dtGraves, per("HID"))
          ' The XID chooses which column receives the description; any other XID fills none of
          ' them but still adds to Grabnummer.
          Select Case xid
            Case AssignTypes.Kunde
              per("Kunde") = obj.Beschreibung
            Case AssignTypes.Interessent
              per("Interessent") = obj.Beschreibung
            Case AssignTypes.Bestatteter
              per("Bestatteter") = obj.Beschreibung
              If Not IsDBNull(_asg("DATE_TO")) Then
                ' Remaining time is DATE_TO, converted by FromX14Date, minus the current time;
                ' e.g. a DATE_TO ten days ahead gives about 10 days, a past date gives a negative
                ' span. Without DATE_TO the column stays DBNull.
                per("Restlaufzeit") = ISH.BLL.FMCommon.FromX14Date(_asg("DATE_TO")) - Now
              End If
          End Select

          lGrabnummern.Sort()
          ' Overwritten on each pass with the comma-joined grave numbers; after the loop the
          ' distinct id2 values are appended in parentheses, e.g. numbers 12 and 14 with assigns a
          ' and b give "12,14 (a,b)".
          per("Grabnummer") = String.Format("{0}", String.Join(",", DirectCast(obj.Grabnummern, List(Of String))))
          If Not lGrabnummer.Contains(_asg("id2")) Then
            lGrabnummer.Add(_asg("id2"))
          End If
        Next 'Zuweisungsloop
        per("Grabnummer") &= String.Format(" ({0})", String.Join(",", lGrabnummer))
      Next
      ' Marks the filled display columns as accepted so they are not pending changes in
      ' m_PersonTable.
      m_PersonTable.AcceptChanges()
      'Group the Rows to only Persons
      Dim l_Group As IEnumerable(Of DataRow) = From row In m_PersonTable Group By id = row.Field(Of Guid)("UID") Into g = Group Select g.FirstOrDefault

      ' The first row per UID is kept. The view sits on a copy, so Persons.Table is not
      ' m_PersonTable. Without persons the copy is an empty table of the same columns, so that
      ' the first person can be added.
      Persons = If(l_Group.Any, l_Group.CopyToDataTable, m_PersonTable.Clone).DefaultView()
      ' Initial order by NAME; Sort later replaces it with the SortedColumns order.
      Persons.Sort = "NAME"
    Catch ex As Exception
      Persons = Nothing
      ISH.LogHandler.ShowError(GetType(BestMainViewModel), "Fehler beim Abfragen der Personen." & vbNewLine & ex.Message, "Bestattung...", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Collects the distinct bereich and nummer values of one hid's grave rows, in first-seen order.
  ''' Example: rows (A,12), (A,14), (B,12) give "Bereiche: A,B; Grabnummern: 12,14". When rows exist
  ''' but no bereich is non-null the text is "Kein Grab"; with no rows it stays empty. The result is
  ''' an anonymous object that QueryPersons reads late-bound.
  ''' </summary>
  Public Function GetGrabBeschreibung(dtGrab As DataTable, hid As String)
    Dim _rows = dtGrab.Select(String.Format("hid = '{0}'", hid))
    Dim ReturnValue As String = String.Empty
    Dim lKategorie As New List(Of String)
    Dim lGrabnummern As New List(Of String)
    If Not _rows Is Nothing AndAlso _rows.Count > 0 Then
      Dim lBereich As New List(Of String)
      For Each row In _rows
        If Not IsDBNull(row("bereich")) AndAlso Not lBereich.Contains(CStr(row("bereich"))) Then
          lBereich.Add(CStr(row("bereich")))
        End If
        If Not IsDBNull(row("nummer")) AndAlso Not lGrabnummern.Contains(CStr(row("nummer"))) Then
          lGrabnummern.Add(CStr(row("nummer")))
        End If
      Next
      If lBereich.Count < 1 Then
        ReturnValue = "Kein Grab"
      Else
        ReturnValue = String.Format("Bereiche: {0}; Grabnummern: {1}", String.Join(",", lBereich), String.Join(",", lGrabnummern))
      End If
    End If
    Return New With {.Beschreibung = ReturnValue, .Grabnummern = lGrabnummern}
  End Function

  ''' <summary>
  ''' Passes the assign type and person to DBLayer.GetAssigns; called after an assignment is added
  ''' or removed.
  ''' </summary>
  Public Sub GetAssigns(AssignType As Guid, Person As DataRowView)
    DBLayer.GetAssigns(m_ds, AssignType, Person)
  End Sub

	''' <summary>
	''' Sets the filter field directly and runs Filter at once, bypassing the timer, so the new row
	''' is not hidden by an active filter; FilterText is raised at the end so the bound box shows
	''' the cleared text. HID is PersonPrefix plus the next number from GetBestattungNextPNR with
	''' "b".
	''' </summary>
	Private Sub OnNewPerson(ByVal param As String)
		'clear the filter
		m_FilterText = ""
		Filter() '(to trigger a refresh)
		'calculate Bestattung person number and add new row
    Dim newPerNr As String = ISH.BLL.FMPerson.GetBestattungNextPNR(m_ds, "b")
    ' AddNew creates the row in the view's table, which is the copy built in QueryPersons, not
    ' m_PersonTable.
    Dim drv As DataRowView = Persons.AddNew()
    drv.Row("UID") = Guid.NewGuid.ToString
    drv.Row("HID") = DBLayer.PersonPrefix & newPerNr
    drv.Row("PNR") = newPerNr
    drv.Row("HID_TYPEID") = 1
    drv.Row("TYPE_UID") = DBLayer.PersonTypeID
    drv.Row("NAME") = "Neue Person"
    drv.Row("CHILDS") = 0
    drv.Row("STATE") = 10
    drv.Row("INTEND") = 0
    drv.Row("PersType") = New Guid("00000000-0000-0000-0009-000000000100")
    drv.Row("Namenstafel") = False

    ' The row is added explicitly, then AcceptChanges marks it Unchanged, so the reject command
    ' stays disabled until the user edits it.
    Persons.Table.Rows.Add(drv.Row)
    drv.Row.AcceptChanges()
    ' Selecting the new row moves the change subscription to it before the commands are
    ' re-queried.
    SelectedPerson = drv
    RaiseCanExecuteChanged()
    'reset filter...
    OnPropertyChanged("FilterText")
	End Sub

	Private Function OnCanNewPerson(ByVal param As String) As Boolean

    Return True
	End Function

  ''' <summary>
  ''' Saves only a row without errors, accepting its changes before and after DBLayer.SavePerson;
  ''' ZUW is then recomputed and the list reloaded, which replaces Persons and reselects the row by
  ''' UID. An exception is shown and the list is not reloaded.
  ''' </summary>
  Private Sub OnSavePerson(ByVal param As DataRowView)
    Try
      If Not param.Row.HasErrors Then
        param.Row.AcceptChanges()
        DBLayer.SavePerson(m_ds, param.Row)

        param.Row.AcceptChanges()
        param.Row("ZUW") = m_HPTC.Convert(param.Row, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
        RaiseCanExecuteChanged()
        ' Reloaded so that a new person's row gets its stored ID: saved again, it is updated, and it can be deleted.
        ReloadPersons()

      Else
        ' A row with errors is not saved; the user is asked to check the data instead.
        MsgBox("Prüfen Sie ob die Daten richtig sind.", MsgBoxStyle.Information)
      End If
    Catch ex As Exception
      ISH.LogHandler.ShowError(GetType(BestMainViewModel), "Beim Speichern ist ein unbekannter Fehler aufgetreten.", ex)
    End Try
  End Sub

	Private Function OnCanSavePerson(ByVal param As DataRowView) As Boolean

    Return True
  End Function

	''' <summary>
	''' After confirmation the person is deleted in the database under the current user's UID, then
	''' the row is deleted from the view's table. An exception is only logged, not shown, and
	''' because it occurs before Row.Delete the row stays in the list.
	''' </summary>
	Private Sub OnDeletePerson(ByVal param As DataRowView)
    Try
      If MsgBox("Soll diese Person wirklich gelöscht werden?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Person löschen...") = MsgBoxResult.Yes Then
        DBLayer.DeletePerson(m_ds, param.Row, m_AppSpace.SecurityProvider.UID)
        param.Row.Delete()
      End If
    Catch ex As Exception
      ISH.LogHandler.LogError(GetType(BestMainViewModel), "Fehler beim Löschen einer Person.", ex)
    End Try
  End Sub

	''' <summary>
	''' Enabled only for a row that still exists (neither Deleted nor Detached) and whose HID has no
	''' assignments, i.e. HasZuweisungen called with Nothing as the type returns 0; this queries the
	''' database each time CanExecute is evaluated.
	''' </summary>
	Private Function OnCanDeletePerson(ByVal param As DataRowView) As Boolean

    If Not param Is Nothing AndAlso param.Row.RowState <> DataRowState.Deleted AndAlso param.Row.RowState <> DataRowState.Detached Then
			'Abfragen ob im Grab zugewiesen
      If DBLayer.HasZuweisungen(m_ds, param.Row("HID"), Nothing) = 0 Then
        Return True
      End If
		End If
		Return False
  End Function

#End Region 'New Person

#Region "Assign Person"

  ''' <summary>
  ''' The parameter is the assign type's XID as text. For each selected grave node an assignment
  ''' from the person's HID to the node's RKVId is inserted unless one exists; afterwards ZUW is
  ''' recomputed, the assigns reloaded and the graves published through PublishAllInternal.
  ''' </summary>
  Private Sub OnAssign(ByVal param As Object)
    Dim _xid As Guid = New Guid(param.ToString())
    For Each _grabNode As ISHGBase In m_Graves
      If Not DBLayer.ExistsZuweisung(m_ds, SelectedPerson.Row("HID"), _grabNode.RKVId, _xid) Then
        'jetzt zuweisung insert
        DBLayer.InsertZuweisung(m_ds, _xid, SelectedPerson.Row("HID"), _grabNode.RKVId, Nothing, Nothing)
        ' Nodes with GewerkID 502 also get an assignment to the id stored in the attached node's
        ' ZU_GRAB_ID field, when one is stored there.
        If _grabNode.GewerkID = 502 Then
          Dim _Ids As String = ""
          ' The field is read only when AttachedObjects is a single ISHGraphNode; otherwise _Ids
          ' stays empty and no second assignment is made.
          If TypeOf _grabNode.AttachedObjects Is ISHGraphNode Then
            Dim snode As ISHGraphNode = _grabNode.AttachedObjects
            Dim s As Object = snode.ThemeFieldValues("ZU_GRAB_ID")
            If s = String.Empty Then
              _Ids = ""
            Else
              _Ids = s.ToString
            End If
          End If

          ' This branch sits inside the outer If, so for a node already assigned to the person the
          ' linked id is not checked either.
          If _Ids <> String.Empty AndAlso Not DBLayer.ExistsZuweisung(m_ds, SelectedPerson.Row("HID"), _Ids, _xid) Then
            DBLayer.InsertZuweisung(m_ds, _xid, SelectedPerson.Row("HID"), _Ids, Nothing, Nothing)
          End If
        End If
      End If
    Next
    SelectedPerson.Row("ZUW") = m_HPTC.Convert(SelectedPerson.Row, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
    GetAssigns(_xid, SelectedPerson)
    'published das Grab...
    BestattungModule.m_DataProvider.PublishAllInternal(m_Graves, False)
  End Sub

  ''' <summary>
  ''' Refreshes m_Graves from the graph selection, and OnAssign then iterates that list, so it acts
  ''' on the selection as of the last evaluation. Enabled when a person is selected and at least one
  ''' 500 or 502 node is selected.
  ''' </summary>
  Private Function OnCanAssign(ByVal param As Object) As Boolean
    GetGravesFromCurrentSelection()

    Dim _xid As Guid = New Guid(param.ToString())
    If Not SelectedPerson Is Nothing Then
      DataElements.HasAssigns(m_ds, _xid, SelectedPerson.Row("HID").ToString, m_AppSpace)
      DBLayer.HasZuweisungen(m_ds, SelectedPerson.Row("HID").ToString, _xid)

      If Not m_Graves Is Nothing AndAlso m_Graves.Count > 0 Then
        Return True
      End If

    End If
    Return False
  End Function

  ''' <summary>
  ''' Removes only the assignment to the first node in m_Graves, which OnCanDeleteAssign allows only
  ''' when exactly one grave is selected. ZUW and the assigns are refreshed whether or not the user
  ''' confirmed.
  ''' </summary>
  Private Sub OnDeleteAssign(ByVal param As Object)
    Dim _xid As Guid = New Guid(param.ToString())
    If MsgBox("Möchten Sie die Zuweisung zum aktuellen Grab wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Zuweisung löschen...") = MsgBoxResult.Yes Then
      'delete assign
      DataElements.DeleteAssign(m_ds, _xid, SelectedPerson.Row("HID"), m_Graves(0).RKVId, m_AppSpace.SecurityProvider.UID)
    End If
    SelectedPerson.Row("ZUW") = m_HPTC.Convert(SelectedPerson.Row, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
    GetAssigns(_xid, SelectedPerson)
  End Sub

  ''' <summary>
  ''' Enabled only when exactly one grave node and a person are selected and an assignment of this
  ''' XID already links them.
  ''' </summary>
  Private Function OnCanDeleteAssign(ByVal param As Object) As Boolean
    Dim _xid As Guid = New Guid(param.ToString())
    'Abfragen ob im Grab zugewiesen
    GetGravesFromCurrentSelection()

    If Not m_Graves Is Nothing AndAlso m_Graves.Count = 1 AndAlso Not SelectedPerson Is Nothing Then
      If DataElements.ExsitsAssign(m_ds, _xid, SelectedPerson.Row("HID").ToString, m_Graves(0).RKVId) Then
        Return True
      End If
    End If
    Return False
  End Function
#End Region 'Assign Person

  ''' <summary>
  ''' RejectChanges restores the values from the row's last AcceptChanges, which is the load, the
  ''' creation in OnNewPerson or the last save.
  ''' </summary>
  Private Sub OnReject(ByVal param As DataRowView)

    param.Row.RejectChanges()
    RaiseCanExecuteChanged()
  End Sub

  ''' <summary>
  ''' Only Modified rows can be reset; a new row from OnNewPerson is Unchanged until it is edited.
  ''' </summary>
  Private Function OnCanReject(ByVal param As DataRowView) As Boolean

    If Not param Is Nothing AndAlso param.Row.RowState = DataRowState.Modified Then
      Return True
    End If
    Return False
  End Function

#Region "Edit Tree"
	''' <summary>
	''' Uses the first 18 characters of each selected node's RKVId as keys (with Nothing values), so
	''' two nodes that share those characters give one key. The keys go to BaumEditViewModel, and
	''' trees are published for them only when the dialog returns True.
	''' </summary>
	Private Sub OnEditTree(ByVal param As Object)

    Dim _dialog As FDialog = FDialog.CreateDialog(Of BaumEdit)("Bäume bearbeiten", m_Container)
    _dialog.SizeToContent = SizeToContent.WidthAndHeight
    Dim _hashList As New Dictionary(Of String, String)

    For Each _Node In m_Graves
      Dim s As String = _Node.RKVId.Substring(0, 18)
      If Not _hashList.Keys.Contains(s) Then
        _hashList.Add(s, Nothing)
      End If
    Next
    _dialog.UIPart.ViewModel = New BaumEditViewModel(m_ds, _hashList)
    If _dialog.ShowDialog Then
      'Da Bäume noch nirgend angezeigt werden stimmt das publishing nicht.
      BestattungModule.m_DataProvider.PublishTrees(_hashList.Keys.ToList, XMLDoc.CurrentXMLDoc)
    End If
  End Sub

	''' <summary>
	''' Can edit tree if grave fields are selected whose number belongs to Gewerk 2
	''' </summary>
	Private Function OnCanEditTree(ByVal param As Object) As Boolean

    GetGravesFromCurrentSelection()
    Dim Gewerk As Integer = 0
    If Not m_Graves Is Nothing AndAlso m_Graves.Count > 0 Then
      For Each _node As ISHGBase In m_Graves
        ' The third "-"-separated part decides: an RKVId such as "a-b-2-c" parses to 2 and enables
        ' the command, "a-b-3-c" disables it. Only the first node whose third part is numeric is
        ' checked; if none parses, the command is enabled.
        If Integer.TryParse(_node.RKVId.Split("-"c)(2), Gewerk) Then  'Verwendung der linken 3 Werte der Selectionierten Grabnummer, kein Bereich I usw.
          Return Gewerk = 2  'Gewerk 2 soll Bearbeitung von Bäumen erhalten
        End If
      Next
      Return True

    End If
    ' No document, no selection or no grave node disables editing.
    Return False
  End Function
#End Region 'Edit Tree

  ''' <summary>
  ''' Hands the shared DS to the dialog's view model and calls Init before Show; errors are shown
  ''' together with the exception text.
  ''' </summary>
  Private Sub OnEditBestatter(ByVal param As Object)
    Try
      Dim dialog As FDialog = FDialog.CreateDialog(Of EditBestatter, EditBestatterViewModel)("Bestatter bearbeiten", m_Container, True)
      Dim VM As EditBestatterViewModel = dialog.UIPart.ViewModel
      VM.ds = DS
      VM.Init()
      dialog.Show()
    Catch ex As Exception
      ISH.LogHandler.ShowError(GetType(BestMainViewModel), String.Format("Fehler beim Laden der Bestatter: {0}", ex), ex)
    End Try
  End Sub
  Private Function OnCanEditBestatter(ByVal param As Object) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Opens the EditTodesfaelle window with ShowDialog on m_ds; errors are shown together with the
  ''' exception text.
  ''' </summary>
  Private Sub OnEditTodesfaelle(ByVal param As Object)
    Try
      Dim wnd As New EditTodesfaelle(m_ds)

      wnd.ShowDialog()
    Catch ex As Exception
      ISH.LogHandler.ShowError(GetType(BestMainViewModel), String.Format("Fehler beim Laden der Todesfaelle: {0}", ex), ex)
    End Try
  End Sub
  Private Function OnCanEditTodesfaelle(ByVal param As Object) As Boolean
    Return True
  End Function
#Region "Reports"
  ''' <summary>
  ''' Registers "BESTDirekt" as the CallingModule string in the container while the report dialog is
  ''' created and resets it to empty after Show. For the six letter-style reports it adds a
  ''' TORRANOR_BEST_KUNDE data source for the selected person; any other parameter only filters and
  ''' runs the reports.
  ''' </summary>
  Public Sub OnShowReport(ByVal param As String)
    Try
      'abfrage der reporttypes in selection data. daher SelectedPerson.Row["HID"]. sehr unschön wenn auswahl in der änderung Namenstafel, Grabentzug dann wird HID abgefragt. (10.03.2014)

      Me.m_Container.RegisterInstance(Of String)("CallingModule", "BESTDirekt")
      Dim _dialog As FDialog = FDialog.CreateDialog(Of Reports)("Berichte Bestattung", m_Container)
      Dim rc As ISH.BLL.Reporting.ucReports = DirectCast(DirectCast(_dialog.UIPart, Reports).DataContext, ReportsViewModel).ReportContent

      Select Case param
        Case "Bestattung", "Grabpflege", "Rechnung", "Grabschmuck", "Grabbepflanzung", "Grabräumung"
          ' With no selected person this throws, and the catch shows the report error.
          Dim hid As String = SelectedPerson("HID")
          ' CStr of a Guid gives the lowercase hyphenated form, so the text comparison matches the
          ' text of AssignTypes.Kunde.
          Dim bKunde As Boolean = (CStr(SelectedPerson("PersType")) = AssignTypes.Kunde.ToString)
          ' For a person who is not a Kunde no data source is added, but the reports are still
          ' filtered and run.
          If Not bKunde AndAlso param = "Rechnung" Then
            MessageBox.Show("Rechnungen können nur für Kunden ausgegeben werden.", "Warnung", MessageBoxButton.OK, MessageBoxImage.Exclamation)
          Else
            Dim daten As System.Data.DataTable
            If param = "Rechnung" Then
              daten = DBLayer.SelectReportDataRechnung(m_ds, hid)
            Else
              ' An empty result only shows the message; the empty table is still added as the data
              ' source.
              daten = DBLayer.SelectReportDataBrief(m_ds, hid, bKunde)
              'reports orientieren sich an zuweisung kunde --> bestatteter. 18.03.2014
              If daten.Rows.Count < 1 Then
                MessageBox.Show(String.Format("Für diesen {0} ist kein {1} zugewiesen worden!{2}Bitte weisen Sie einen zu.", If(bKunde, "Kunden", "Bestatteten"), If(bKunde, "Bestatteter", "Kunde"), vbCrLf), "Fehler", MessageBoxButton.OK, MessageBoxImage.Error)
              End If
            End If
            ' Every data row receives the raw RKVView.Costumer setting and the bKunde flag.
            daten.Columns.Add("COSTUMER", GetType(String))
            daten.Columns.Add("IsKunde", GetType(Boolean))

            For Each row As Object In daten.Rows
              row("COSTUMER") = ISH.PropertyService.Get(Of String)("RKVView.Costumer", String.Empty)
              row("IsKunde") = bKunde
            Next
            rc.DataSources.Add("TORRANOR_BEST_KUNDE", daten)
          End If
      End Select
      DirectCast(_dialog.UIPart, Reports).HideAuswahl()
      rc.FilterReports(param)
      rc.RunReport()

      _dialog.Show()
      Me.m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
    Catch ex As Exception
      ISH.LogHandler.ShowError(GetType(BestMainViewModel), "Fehler beim Öffnen des Berichts.", ex)
    End Try
  End Sub
#End Region 'Reports

#Region "RiseCanExecute"
  ''' <summary>
  ''' Re-queries only the four person commands; the assign, delete-assign and tree commands are not
  ''' refreshed here.
  ''' </summary>
  Private Sub RaiseCanExecuteChanged()
    Me.CommandNewPerson.RaiseCanExecuteChanged()
    Me.CommandReject.RaiseCanExecuteChanged()
    Me.CommandSavePerson.RaiseCanExecuteChanged()
		Me.CommandDeletePerson.RaiseCanExecuteChanged()
	End Sub
#End Region 'RiseCanExecute

#Region "private Functions"
	''' <summary>
	''' Remembers the selected row, reloads, and reselects the first row with the same UID. If no
	''' row matches, SelectedPerson keeps the old row view from the replaced view.
	''' </summary>
	Private Sub ReloadPersons()
    ''reloads the Person Dataview
    Dim cp = SelectedPerson
    QueryPersons()
    For Each drv As DataRowView In Persons
      If drv.Row("UID") = cp.Row("UID") Then
        SelectedPerson = drv
        Return
      End If
    Next
  End Sub

  ''' <summary>
  ''' Gets the Selected Graves
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub GetGravesFromCurrentSelection()
    ' Starts from an empty list, so a selection without 500 or 502 nodes gives an empty list,
    ' while a missing document or selection gives Nothing; both disable the grave commands.
    m_Graves = New List(Of ISHGBase)
    If Not XMLDoc.CurrentXMLDoc Is Nothing Then
      Dim hash As ISH.ISHCollections.ISHHashArrayList = XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects
      If Not hash Is Nothing Then
        For Each _node As ISHGBase In hash
          If _node.GewerkID = 500 OrElse _node.GewerkID = 502 Then
            m_Graves.Add(_node)
          End If
        Next
      Else
        m_Graves = Nothing
      End If
    Else
      m_Graves = Nothing
    End If
	End Sub

#End Region 'private Functions

#Region "INotifyPropertyChanged"

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Private Sub OnPropertyChanged(ByVal Name As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
  End Sub
#End Region 'INotifyPropertyChanged

#Region "Filter Properties"
  Public Delegate Sub FilteredEventHandler()
  Public Event Filtered As FilteredEventHandler
  ''' <summary>
  ''' The Dispatcher is passed ByRef: a handler must set it, and without a handler that does so the
  ''' timer never applies the filter.
  ''' </summary>
  Public Delegate Sub FilteringEventHandler(ByRef Disp As Dispatcher)
  Public Event Filtering As FilteringEventHandler

  ''' <summary>
  ''' Each set restarts the delay instead of filtering at once.
  ''' </summary>
  Public Property FilterText As String
    Get
      Return m_FilterText
    End Get
    Set(value As String)
      m_FilterText = value
      RestartFilterTimer()
      OnPropertyChanged("FilterText")
    End Set
  End Property

  Public Property FilterColumns As List(Of String)
    Get
      Return m_FilterColumns
    End Get
    Set(value As List(Of String))
      m_FilterColumns = value
      RestartFilterTimer()
      OnPropertyChanged("FilterColumns")
    End Set
  End Property

  Private Sub RestartFilterTimer()
    m_FilterTimer.Stop()
    m_FilterTimer.Start()
  End Sub

  ''' <summary>
  ''' Runs on a timer thread; Filter is posted to the returned dispatcher, so the RowFilter change
  ''' and PropertyChanged happen on that dispatcher's thread.
  ''' </summary>
  Private Sub FilterTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_FilterTimer.Elapsed
    Dim Disp As Dispatcher = Nothing
    RaiseEvent Filtering(Disp)
    If Disp IsNot Nothing Then Disp.BeginInvoke(New Action(AddressOf Filter))
  End Sub

  ''' <summary>
  ''' Builds an OR of LIKE "*text*" clauses over FilterColumns; brackets, * and % are wrapped in [ ]
  ''' and quotes are doubled so they match literally. E.g. 50% on NAME and PNR gives "NAME LIKE
  ''' '*50[%]*' OR PNR LIKE '*50[%]*' ". An empty or Nothing text gives an empty filter that shows
  ''' every row.
  ''' </summary>
  Private Sub Filter()
    Dim RowFilter As String = ""
    If FilterText <> String.Empty AndAlso FilterColumns.Count > 0 Then
      Dim escapedText As String = System.Text.RegularExpressions.Regex.Replace(FilterText, "[\[\]\*%]", "[$0]").Replace("'", "''")
      For Each fc In FilterColumns
        RowFilter &= String.Format("{0} LIKE '*{1}*' OR ", fc, escapedText)
      Next
      ' Removes the final "OR " (three characters), leaving a trailing space.
      RowFilter = RowFilter.Substring(0, RowFilter.Length - 3)
    End If
    Persons.RowFilter = RowFilter
    OnPropertyChanged("Persons")
  End Sub
#End Region 'Filter Properties

#Region "Sort "

  Private m_SortedColumns As New Dictionary(Of String, System.ComponentModel.ListSortDirection)
  Public ReadOnly Property SortedColumns As Dictionary(Of String, System.ComponentModel.ListSortDirection)
    Get
      Return m_SortedColumns
    End Get
  End Property

  ''' <summary>
  ''' Joins SortedColumns in dictionary enumeration order, e.g. NAME Ascending and PNR Descending
  ''' give "NAME ASC, PNR DESC" after TrimEnd strips the last comma and space. An empty dictionary
  ''' gives an empty string, which clears the NAME sort set at load.
  ''' </summary>
  Public Sub Sort()
    Dim sortText As String = ""
    For Each ks In m_SortedColumns.Keys
      sortText &= ks & " " & If(m_SortedColumns(ks) = ListSortDirection.Ascending, "ASC", "DESC") & ", "
    Next
    sortText = sortText.TrimEnd(", ".ToCharArray)
    Me.Persons.Sort = sortText
	End Sub

#End Region 'Sort 

#Region "Eventhandler"
	''' <summary>
	''' Any edit to the selected row re-queries the person commands, e.g. enabling reject once the
	''' row becomes Modified.
	''' </summary>
	Private Sub m_SelectedPerson_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_SelectedPerson.PropertyChanged
		RaiseCanExecuteChanged()
	End Sub

#End Region 'Eventhandler

End Class 'BestMainViewModel
