' Lists the grave assignments of the person bound as DataContext (a DataRowView) in the grid
' dgZuw, and runs its context-menu actions. The actions delete an assignment, zoom to and select
' the grave in the current plan, fill the print settings for the grave, edit the assignment's
' runtime in a Laufzeit dialog, and turn a prospect assignment into a customer one. m_Person
' mirrors DataContext, so edits to the person row trigger Reload. Actions that change data then
' publish the affected grave ids through BestattungModule.m_DataProvider, reload the grid and
' clear the HID2PersonTypeConverter cache.
Imports Microsoft.Practices.Unity
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ISH
Imports ISH.XMLStructure
Imports ISH.ISH2DEngine
Imports System.Globalization
Imports TORRANOR.Framework.Core

Public Class Zuweisungen

    ''' <summary>
    ''' Passed to every DBLayer, DataElements and Laufzeit call that reads or writes assignments.
    ''' </summary>
    Private m_ds As ISHDataSource
    Private m_Container As IUnityContainer
    ''' <summary>
    ''' Shared across all instances: it keeps the grave last found by cmdPrepareForPrint_Click.
    ''' </summary>
    Public Shared ShowGrave As ISHGraphObjects.ISHGPolyLine

    Public Sub New(ByVal ds As ISHDataSource, ByVal container As IUnityContainer)
        InitializeComponent()
        m_ds = ds
        m_Container = container
    End Sub

    Private Sub Zuweisungen_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Assigning the WithEvents field rehooks m_Person_PropertyChanged to the new row, so later
        ' edits of the person reload the grid.
        m_Person = DataContext
    End Sub

    Private Sub Zuweisungen_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Reload()
    End Sub

    ''' <summary>
    ''' Does nothing unless DataContext is a DataRowView. Loads the assignments for the person's HID
    ''' and adds a computed column holding the remaining time until DATE_TO.
    ''' </summary>
    Public Sub Reload()
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is DataRowView Then
            Dim dt As DataTable = DBLayer.SelectZuweisungen(m_ds, DataContext("HID"))
            ' Columns.Add with only a name creates a String column, so Rest holds display text.
            dt.Columns.Add("Rest")
            For Each row As DataRow In dt.Rows
                ' Rows without DATE_TO keep Rest empty, since there is no end date to count down
                ' to.
                If Not IsDBNull(row("DATE_TO")) Then
                    row("Rest") = BLL.FMCommon.TimeSpanToDate(Now, BLL.FMCommon.FromX14Date(row("DATE_TO")), , , )
                End If
            Next
            ' Accepting changes keeps the computed Rest values from leaving the rows in the
            ' Modified state.
            dt.AcceptChanges()
            dgZuw.ItemsSource = dt.DefaultView
        End If
    End Sub

    ''' <summary>
    ''' Errors are reported through LogHandler. With no row selected, the indexer on drv throws, and
    ''' that exception is shown there too.
    ''' </summary>
    Private Sub cmdDeleteAssign_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim drv As DataRowView = dgZuw.SelectedItem
            If MsgBox("Möchten Sie die Zuweisung zum aktuellen Grab wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Zuweisung löschen...") = MsgBoxResult.Yes Then
                DataElements.SetAssignStateDeleted(m_ds, drv("XID"), drv("Id1"), drv("Id2"))
            End If
            ' Recomputes the ZUW display text of the person row from its current assignments.
            DataContext.Row("ZUW") = (New HID2PersonTypeConverter).Convert(DataContext.Row, GetType(String), Nothing, CultureInfo.CurrentCulture)

            ' Reloads the assignments of the removed type into the person row, then republishes
            ' the document and the affected grave.
            DBLayer.GetAssigns(m_ds, drv("XID"), DataContext)
            BestattungModule.m_DataProvider.PublishData(XMLDocument.XMLDoc.CurrentXMLDoc)
            Dim ids As New HashSet(Of String)
            ids.Add(drv("Id2"))
            BestattungModule.m_DataProvider.PublishAllInternal(BestattungModule.GetCurrentXMLDocISHGBaseListFromRKVIdHashSet(ids), False)
            Reload()
            HID2PersonTypeConverter.ClearCache()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(Zuweisungen), "Fehler beim Löschen der Zuweisung!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks up the visual tree recursively until it finds a BestMain ancestor. It returns Nothing
    ''' once the walk passes the root, because GetParent then yields Nothing.
    ''' </summary>
    Private Function GetBestMain(ByVal Child As DependencyObject) As BestMain
        If Child Is Nothing Then Return Nothing
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(Child)
        If TypeOf parent Is BestMain Then
            Return parent
        Else
            Return GetBestMain(parent)
        End If
    End Function

    Private Sub dgZuw_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The context menu is usable only while a row is selected.
        cmZuw.IsEnabled = (dgZuw.SelectedItem IsNot Nothing)
    End Sub

    Private Sub m_Person_PropertyChanged(sender As System.Object, e As ComponentModel.PropertyChangedEventArgs) Handles m_Person.PropertyChanged
        Reload()
    End Sub

    Private Sub cmdMarkGrave_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Closes the context menu before zooming, so it does not stay open over the plan.
        CType(CType(sender, MenuItem).Parent, ContextMenu).IsOpen = False

        Dim ShowGraveObj As ISHGraphObjects.ISHGBase = Nothing
        ' Linear scan for the first graph object whose RKVId equals the selected row's ID2. It
        ' zooms there with factor 10, then deselects everything and selects that object inside one
        ' select transaction.
        For Each graveobj As ISHGraphObjects.ISHGBase In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
            If graveobj.RKVId = dgZuw.SelectedItem("ID2") Then
                BestattungModule.m_PManager.ZoomOnElement(graveobj, 10)
                XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.BeginSelectTransaction()
                XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
                graveobj.SelectMe(False)
                XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.EndSelectTransaction()
                ShowGraveObj = graveobj
                Exit For
            End If
        Next

        If ShowGraveObj Is Nothing Then
            MsgBox("Dieses Grab ist nicht im aktuellen Plan.", MsgBoxStyle.Exclamation, "Bestattung...")
        End If

    End Sub

    ''' <summary>
    ''' Strips each known extension anywhere in the path, then appends .dwf. For example,
    ''' "plan.rkvv.gzip" becomes "plan" and then "plan.dwf".
    ''' </summary>
    Private Function GetDWFPath(ByVal Path As String) As String
        Return Path.Replace(".rkvv", "").Replace(".gzip", "").Replace(".xml", "").Replace(".dwf", "") & ".dwf"
    End Function

    ''' <summary>
    ''' Finds and selects the grave like cmdMarkGrave_Click, but also stores it in ShowGrave. If the
    ''' grave is not in the plan, it stops before any print setting is written.
    ''' </summary>
    Private Sub cmdPrepareForPrint_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim ShowGraveObj As ISHGraphObjects.ISHGBase = Nothing

        For Each graveobj As ISHGraphObjects.ISHGBase In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
            If graveobj.RKVId = dgZuw.SelectedItem("ID2") Then
                ShowGrave = graveobj
                BestattungModule.m_PManager.ZoomOnElement(graveobj, 10)
                XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.BeginSelectTransaction()
                XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
                graveobj.SelectMe(False)
                XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.EndSelectTransaction()
                ShowGraveObj = graveobj
                Exit For
            End If
        Next

        If ShowGraveObj Is Nothing Then
            MsgBox("Dieses Grab ist nicht im aktuellen Plan.", MsgBoxStyle.Exclamation, "Bestattung...")
            Exit Sub
        End If

        ' The print view reads these Bestattung session keys: foreground viewer, open print
        ' window, the Plk value and a 1:1000 scale.
        SessionService.Set("Bestattung", "RKVView_ViewerDoc_Foreground", 1)
        SessionService.Set("Bestattung", "RKVView_Print_WindowOpen", 1)

        SessionService.Set("Bestattung", "RKVView_Print_Plk", "ZenbeNix")
        SessionService.Set("Bestattung", "RKVView_Print_PlkProperties_Masstab", "1:1000")


        Dim Rufname As String = ""
        ' GESCHL "m" gives "Herr" and "w" gives "Frau", in any case. Any other value leaves the
        ' salutation empty, so the text then starts with a space.
        Select Case m_Person("GESCHL").ToString.ToLower
            Case "m"
                Rufname = "Herr"
            Case "w"
                Rufname = "Frau"
        End Select

        Rufname = Rufname + " " + m_Person("VNAM").ToString + " " + m_Person("FNAM").ToString

        'Grabnummer auf dem Plan einblenden
        Rufname = Rufname & (" - " & (New GrabConverter).Convert(dgZuw.SelectedItem("ID2"), GetType(String), Nothing, CultureInfo.CurrentCulture))

        ' For example, GESCHL "W" gives "Frau <VNAM> <FNAM> - <grave number>" as the remark
        ' printed on the plan.
        SessionService.Set("Bestattung", "RKVView_Print_PlkProperties_Bemerkung", Rufname)

        ' Set after all other print values, so the refresh sees the complete settings.
        SessionService.Set("Bestattung", "RKVView_Print_Refresh", 1)

    End Sub

    ''' <summary>
    ''' Builds the runtime dialog for this person, grave and assignment type. Results are applied
    ''' whether or not the dialog was confirmed.
    ''' </summary>
    Private Sub cmdChangeRuntime_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim Id2 As String = dgZuw.SelectedItem("ID2").ToString
        Dim hid As String = m_Person("HID")
        Dim myLZ As New Laufzeit(hid, Id2, dgZuw.SelectedItem("XID"), m_ds)
        ' The grave id is passed already wrapped in single quotes. DateTo ends up as the DATE_TO
        ' of the last buried-person row that has one.
        Dim dt As DataTable = TORRANOR.Framework.Core.ModuleLayers.Best.DBlayerBest.SelectPersonForGrab(m_ds, "'" & Id2 & "'", AssignTypes.Bestatteter)
        For Each row As DataRow In dt.Rows
            If Not IsDBNull(row("DATE_TO")) Then
                myLZ.DateTo = BLL.FMCommon.FromX14Date(row("DATE_TO"))
            End If
        Next
        ' Without an end date, Years defaults by grave type and customer. Row and urn graves get
        ' 25 (Amt_Selratro) or 20 (Albezo), others 50 or 20. Other customers leave Years unset.
        If Not myLZ.DateTo.HasValue Then
            Dim grabsort As String = DBLayer.SelectGrabArt(m_ds, dgZuw.SelectedItem("ID2"))
            ' The comparison ignores case because both sides are lowercased.
            If grabsort.ToLower = "reihengräber" OrElse grabsort.ToLower = "urnengrab" OrElse grabsort.ToLower = "urne" Then
                Select Case BestMainViewModel.Kunde
                    Case BestMainViewModel.RKVKunde.Amt_Selratro
                        myLZ.Years = 25
                    Case BestMainViewModel.RKVKunde.Albezo
                        myLZ.Years = 20
                End Select
            Else
                Select Case BestMainViewModel.Kunde
                    Case BestMainViewModel.RKVKunde.Amt_Selratro
                        myLZ.Years = 50
                    Case BestMainViewModel.RKVKunde.Albezo
                        myLZ.Years = 20
                End Select
            End If
        End If
        ' If the burial date can't be parsed, the runtime starts at the current time instead.
        Dim bestattungsdatum As Date? = DatumValidation.GetDateFromString(m_Person("Bestattungsdatum").ToString)
        If bestattungsdatum.HasValue Then
            myLZ.DateFrom = bestattungsdatum
        Else
            myLZ.DateFrom = Now
        End If
        myLZ.ShowDialog()

        Dim ids As New HashSet(Of String)
        ids.Add(dgZuw.SelectedItem("ID2"))
        BestattungModule.m_DataProvider.PublishAllInternal(BestattungModule.GetCurrentXMLDocISHGBaseListFromRKVIdHashSet(ids), False)

        ' The assignment type is compared as Guid text, and the grave id is written into the
        ' person column named after that type.
        If dgZuw.SelectedItem("XID").ToString = AssignTypes.Bestatteter.ToString Then
            DataContext("Bestatteter") = dgZuw.SelectedItem("ID2").ToString
        ElseIf dgZuw.SelectedItem("XID").ToString = AssignTypes.Interessent.ToString Then
            DataContext("Interessent") = dgZuw.SelectedItem("ID2").ToString
        ElseIf dgZuw.SelectedItem("XID").ToString = AssignTypes.Kunde.ToString Then
            DataContext("Kunde") = dgZuw.SelectedItem("ID2").ToString
        End If

        HID2PersonTypeConverter.ClearCache()
    End Sub

    ''' <summary>
    ''' Acts only on prospect assignments. For any other type, the click does nothing.
    ''' </summary>
    Private Sub cmdChangeToKunde_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim drv As DataRowView = dgZuw.SelectedItem
            If CType(drv("XID"), Guid) = AssignTypes.Interessent Then
                If MsgBox("Möchten Sie diese Zuweisung wirklich ändern?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Zuweisungstyp ändern...") = MsgBoxResult.Yes Then
                    ' Removes the prospect assignment first. A customer assignment is inserted
                    ' only if one does not already exist, which avoids duplicates.
                    DataElements.SetAssignStateDeleted(m_ds, drv("XID"), drv("Id1"), drv("Id2"))
                    If Not DBLayer.ExistsZuweisung(m_ds, drv("Id1"), drv("Id2"), AssignTypes.Kunde) Then
                        DBLayer.InsertZuweisung(m_ds, AssignTypes.Kunde, drv("Id1"), drv("Id2"), Nothing, Nothing)
                    End If
                    DataContext.Row("PersType") = AssignTypes.Kunde
                    DataContext.Row("ZUW") = (New HID2PersonTypeConverter).Convert(DataContext.Row, GetType(String), Nothing, CultureInfo.CurrentCulture)

                    ' Refreshes both the old and the new assignment type on the person row before
                    ' saving it, so the saved row matches the database.
                    DBLayer.GetAssigns(m_ds, drv("XID"), DataContext)
                    DBLayer.GetAssigns(m_ds, AssignTypes.Kunde, DataContext)
                    DBLayer.SavePerson(m_ds, DataContext.Row)
                    Dim ids As New HashSet(Of String)
                    ids.Add(drv("Id2"))
                    BestattungModule.m_DataProvider.PublishAllInternal(BestattungModule.GetCurrentXMLDocISHGBaseListFromRKVIdHashSet(ids), False)
                    Reload()
                    HID2PersonTypeConverter.ClearCache()
                End If
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(Zuweisungen), "Fehler beim Ändern der Zuweisung!", ex)
        End Try
    End Sub

    Private Shared m_Zuweisungen As Object
    ''' <summary>
    ''' WithEvents lets m_Person_PropertyChanged follow whichever row is assigned.
    ''' </summary>
    Private WithEvents m_Person As DataRowView

End Class
