' Shows responsible-person assignments per element, limited to elements the security provider
' assigns to the user. The user can add the currently viewed element, pick persons, change the
' type and the Gewerk in grid combo columns, delete rows and search. The constructor subscribes to
' the command-executed event and replays a matching view/edit entry from the command history to
' learn the current element. Loaded re-subscribes if needed, fills both combo sources, reloads the
' grid table and adds the name columns that search filters on, and Unloaded unsubscribes. Each
' edit is written through DataResponsibles at once, so OK and Cancel save nothing.
Imports System.Linq
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports ISH
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports System.Data
Imports ISH.BLL
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports ISH.BLL.Persons
Public Class MTResponsibles
    Inherits DialogUIPart
    Private m_ds As ISHDataSource
    Private m_SelectedEntry As PIDXEntry
    Private m_AppSpace As ApplicationSpace
    Private m_dt As DataTable
    ''' <summary>
    ''' Separate view over the grid's table, so search filters never touch the table's DefaultView
    ''' that the grid is first bound to.
    ''' </summary>
    Private m_dataView As DataView
    ''' <summary>
    ''' Filled on each Loaded, keyed by the whole PNR field text; a repeated PNR string overwrites
    ''' its earlier entry.
    ''' </summary>
    Private m_personsDictionary As New Dictionary(Of String, String)
    Private m_commandEvent As Events.CommandExecutedEvent

    Public Sub New(ByVal ds As ISHDataSource, container As IUnityContainer)
        MyBase.New()
        InitializeComponent()

        m_ds = ds
        m_AppSpace = container.Resolve(Of ApplicationSpace)()
        m_commandEvent = container.Resolve(Of IEventAggregator)().GetEvent(Of Events.CommandExecutedEvent)()
        ' True keeps a strong reference to this handler, so Unloaded must unsubscribe or the event
        ' keeps this control alive.
        m_commandEvent.Subscribe(AddressOf OnCommandExecuted, True)

        ' Takes only the first history entry whose key is view or edit. Its parameter is always
        ' paired with the view command, so OnCommandExecuted accepts edit entries too.
        For n As Integer = 0 To m_AppSpace.CommandHistory.Count - 1
            Select Case m_AppSpace.CommandHistory.Item(n).Key
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    OnCommandExecuted(New Events.CommandExecutedEventArgs(m_AppSpace.CommandHistory.Item(n).Value, m_AppSpace.GetCommand("TORRANOR_Object_View")))
                    Exit For
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Remembers the entry for cmdInsertCurrent_Click and shows its hierarchical name joined with "
    ''' - ". The parameter must be a SingleEntryCommandParameter, or the cast throws.
    ''' </summary>
    Public Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        If e.Command.Name = "TORRANOR_Object_View" OrElse e.Command.Name = "TORRANOR_Object_Edit" Then

            m_SelectedEntry = CType(e.Param, SingleEntryCommandParameter).PIDXEntry
            txtCurrentElement.Text = DataElements.SelectRecursiveNameFromElement(m_ds, m_SelectedEntry.HID, " - ")
        End If
    End Sub

    Private Sub MTResponsibles_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Unloaded removed the subscription and the control can be loaded again. The Contains
        ' check prevents a second subscription that would run the handler twice per command.
        If Not m_commandEvent.Contains(AddressOf OnCommandExecuted) Then
            m_commandEvent.Subscribe(AddressOf OnCommandExecuted, True)
        End If
        Try

            FillPersonTypes()
            FillGewerke()
            LoadResponsibles()
            ' LoadResponsibles has just bound the grid to a new table's DefaultView, so this reads
            ' that table back from the grid.
            m_dt = CType(dgPersons.ItemsSource, DataView).Table
            m_dataView = New DataView(m_dt)


            ' Build the Dictionary of the PNRs and the names of their persons
            For Each r As DataRow In m_dt.Rows
                Dim pnr = r("PNR").ToString()
                Dim personName = FMPerson.PNRs2Names(m_ds, pnr, ";")
                m_personsDictionary(pnr) = personName

            Next

            ' These columns hold display text for search, since the combo columns store only IDs.
            ' The table is new on every load, so adding them again does not collide.
            m_dt.Columns.Add("TypeNames", GetType(String))
            m_dt.Columns.Add("GewerkNames", GetType(String))

            ' Retrieve persons types and Gewerke
            Dim dtTypes = DataResponsibles.SelectResponsiblesTypes(m_ds)
            Dim dtGewerke = DataResponsibles.SelectGewerke(m_ds)


            ' Repeats FillGewerke's setup on a fresh table, so "kein Gewerk" also exists here for
            ' ID 0. It then replaces the combo source with this table.
            If dtGewerke IsNot Nothing Then
                ' Kopfzeile neu bauen: Sie enthält "Kein Gewerk" statt LOOKUPID=0.
                Dim kopf As DataRow = dtGewerke.NewRow
                kopf("LOOKUPID") = 0
                kopf("VALUE") = "kein Gewerk"
                dtGewerke.Rows.InsertAt(kopf, 0)
                ' colGewerk ist die Kolonne der Gewerke.
                colGewerk.SetValue(DataGridComboBoxColumn.ItemsSourceProperty, dtGewerke.DefaultView)
            End If
            ' Iterate through each row in m_dt to populate TypeNames and GewerkNames
            For Each row As DataRow In m_dt.Rows
                ' Retrieve PersonType and GewerkId from the current row
                Dim personTypeId As Integer = Convert.ToInt32(row("PersonType"))

                ' Get the TypeName using the PersonType
                Dim typeName As String = GetTypeNameForTypeId(personTypeId, dtTypes)


                row("TypeNames") = typeName

                ' A missing Gewerk is treated as 0, which resolves to the "kein Gewerk" row
                ' inserted above.
                Dim gewerkId As Integer = 0
                If Not IsDBNull(row("GewerkId")) Then
                    gewerkId = Convert.ToInt32(row("GewerkId"))
                End If
                Dim gewerkName As String = GetGewerkNameForGewerkId(gewerkId, dtGewerke)
                row("GewerkNames") = gewerkName
            Next

        Catch ex As Exception
            ' Rows handled before a failure keep the names already written.
            MessageBox.Show("An error occurred during loading: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    Private Sub MTResponsibles_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        m_commandEvent.Unsubscribe(AddressOf OnCommandExecuted)
    End Sub

    ''' <summary>
    ''' Errors are logged rather than rethrown, so Loaded still goes on to load the grid.
    ''' </summary>
    Private Sub FillPersonTypes()
        Try
            Dim dtTypes = DataResponsibles.SelectResponsiblesTypes(m_ds)
            If dtTypes IsNot Nothing Then
                colTypes.SetValue(DataGridComboBoxColumn.ItemsSourceProperty, dtTypes.DefaultView)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MTResponsibles), "Fehler beim laden der Verantwortlichen (Typen).", ex)
        End Try
    End Sub
    ''' <summary>
    ''' The extra row gives the combo a selectable entry with value 0 for rows without a Gewerk.
    ''' </summary>
    Private Sub FillGewerke()
        Try
            Dim dtGewerke = DataResponsibles.SelectGewerke(m_ds)
            If dtGewerke IsNot Nothing Then
                ' Kopfzeile neu bauen: Sie enthält "Kein Gewerk" statt LOOKUPID=0.
                Dim kopf As DataRow = dtGewerke.NewRow
                kopf("LOOKUPID") = 0
                kopf("VALUE") = "kein Gewerk"
                dtGewerke.Rows.InsertAt(kopf, 0)
                ' colGewerk ist die Spalte der Gewerke.
                colGewerk.SetValue(DataGridComboBoxColumn.ItemsSourceProperty, dtGewerke.DefaultView)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MTResponsibles), "Fehler beim laden der Gewerke.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a new table on each call. Rows whose HID is not assigned to the user are marked
    ''' deleted, and AcceptChanges then drops them from memory only, with no database write.
    ''' </summary>
    Private Sub LoadResponsibles()
        Dim dtResponsibles = DataResponsibles.SelectResponsibles(m_ds)
        dtResponsibles.Columns.Add("Persons", GetType(String))
        For Each row As DataRow In dtResponsibles.Rows
            If m_AppSpace.SecurityProvider.IsHidAssigned(New [HID](row("HID").ToString)) Then
                row("Persons") = FMPerson.PNRs2Names(m_ds, row("PNR").ToString, ";")
                row("ElementName") = DataElements.SelectRecursiveNameFromElement(m_ds, New [HID](CStr(row("HID"))), " - ")
            Else
                row.Delete()
            End If
        Next
        dtResponsibles.AcceptChanges()

        Dim bd As New Binding()
        bd.Source = dtResponsibles.DefaultView
        dgPersons.SetBinding(DataGrid.ItemsSourceProperty, bd)
    End Sub

    ''' <summary>
    ''' Nothing happens until a view/edit command has set m_SelectedEntry. After the insert, the
    ''' whole Loaded routine runs again to reload the grid.
    ''' </summary>
    Private Sub cmdInsertCurrent_Click(sender As Object, e As RoutedEventArgs)
        If m_SelectedEntry IsNot Nothing Then
            DataResponsibles.InsertResponsibleElement(m_ds, m_SelectedEntry.HID.ToString)
            MTResponsibles_Loaded(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Works on the row of the clicked button. On OK the chosen PNRs and names are written to the
    ''' row and saved at once.
    ''' </summary>
    Private Sub cmdAddPNR_Click(sender As Object, e As RoutedEventArgs)
        ' Acts on the row the button belongs to.
        Dim rV As DataRowView = CType(CType(sender, FrameworkElement).DataContext, DataRowView)

        Dim pnrSelector As New Persons.PersonSelector(rV("PNR").ToString, 30,
                                              m_ds, Persons.PersonSelector.FormContent.All, Persons.PersonSelector.FormInitialState.WithPnr,
                                              Persons.PersonSelector.ExternalActions.None, Nothing)

        If pnrSelector.ShowSelector(Nothing) = System.Windows.Forms.DialogResult.OK Then
            rV("PNR") = pnrSelector.PNRs
            rV("Persons") = pnrSelector.Names

            ' CInt cannot convert DBNull, so the Gewerk is set to 0 before the update call.
            If IsDBNull(rV("GewerkId")) Then
                rV("GewerkId") = 0
            End If

            DataResponsibles.UpdateResponsibles(m_ds, CInt(rV("ID")), CStr(rV("PNR")), CInt(rV("PersonType")), CInt(rV("GewerkId")))
        End If
    End Sub

    ''' <summary>
    ''' Takes the row from SelectedItem, which relies on the edited row being selected. The new
    ''' combo value is taken for the edited column and the row's stored values for the rest. If no
    ''' combo entry is chosen, CInt(Nothing) writes 0.
    ''' </summary>
    Private Sub dgPersons_CellEditEnding(sender As Object, e As ISH.Wpf.Controls.DataGridCellEditEndingEventArgs) Handles dgPersons.CellEditEnding
        Dim rV As DataRowView = CType(dgPersons.SelectedItem, DataRowView)

        If e.Column Is colGewerk Then
            DataResponsibles.UpdateResponsibles(m_ds, CInt(rV("ID")), CStr(rV("PNR")), CInt(rV("PersonType")), CInt(CType(e.EditingElement, ComboBox).SelectedValue))

        ElseIf e.Column Is colTypes Then
            DataResponsibles.UpdateResponsibles(m_ds, CInt(rV("ID")), CStr(rV("PNR")), CInt(CType(e.EditingElement, ComboBox).SelectedValue), If(IsDBNull(rV("GewerkId")), 0, CInt(rV("GewerkId"))))
        End If
    End Sub

    ''' <summary>
    ''' Removes the row from the database, then deletes it locally and commits it, so the grid
    ''' updates without a reload. AcceptChanges commits every pending change in that table, not only
    ''' this delete.
    ''' </summary>
    Private Sub cmdRemove_Click(sender As Object, e As RoutedEventArgs)
        Dim rV As DataRowView = CType(CType(sender, FrameworkElement).DataContext, DataRowView)

        If MsgBox("Wollen Sie die Verantwortlichen wirklich löschen?", MsgBoxStyle.YesNo, "Verantwortliche löschen...") = MsgBoxResult.Yes Then
            DataResponsibles.DeleteResponsibles(m_ds, CInt(rV("id")))
            rV.Row.Delete()
            rV.Row.Table.AcceptChanges()
            dgPersons.UpdateLayout()
        End If
    End Sub

    ''' <summary>
    ''' Only flags the result; all changes have already been saved.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        m_DialogResult = True
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The filter text is wrapped in % on both sides. For example, "50%" becomes ElementName LIKE
    ''' '%50[%]%' and so on for each column. The grid is switched to m_dataView. Clearing only
    ''' resets RowFilter, so a grid already on m_dataView then shows all rows.
    ''' </summary>
    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs)
        Dim searchText As String = txtSearch.Text.ToLower()

        If Not String.IsNullOrWhiteSpace(searchText) Then
            Dim pattern As String = EscapeLikeValue(searchText)
            ' Construct the filter expression with OR conditions
            Dim filterExpression As String = $"ElementName LIKE '%{pattern}%' OR " &
                                         $"Persons LIKE '%{pattern}%' OR " &
                                         $"TypeNames LIKE '%{pattern}%' OR " &
                                         $"HID LIKE '%{pattern}%' OR " &
                                         $"TypeNames LIKE '%{pattern}%' OR " &
                                         $"GewerkNames LIKE '%{pattern}%'"

            ' Apply the filter to the DataView
            m_dataView.RowFilter = filterExpression
            dgPersons.ItemsSource = m_dataView
            dgPersons.UpdateLayout()
        Else
            ' Clear the filter if search string is empty
            m_dataView.RowFilter = ""
        End If
    End Sub

    ''' <summary>
    ''' Wraps the DataView LIKE wildcards and brackets in brackets so they match literally, and
    ''' doubles quotes so they stay inside the string literal. For example, o'k* becomes o''k[*].
    ''' </summary>
    Private Function EscapeLikeValue(value As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In value
            If c = "*"c OrElse c = "%"c OrElse c = "["c OrElse c = "]"c Then
                sb.Append("[").Append(c).Append("]")
            ElseIf c = "'"c Then
                sb.Append("''")
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the first matching TypeName, or "" when the ID is not in the table.
    ''' </summary>
    Private Function GetTypeNameForTypeId(typeId As Integer, dtTypes As DataTable) As String
        Dim selectedType As String = "" ' Initialize as empty

        ' Find the row where TypeId equals the provided typeId
        Dim rows As DataRow() = dtTypes.Select($"TypeId = {typeId}")

        ' Check if any row is found
        If rows.Length > 0 Then
            ' Get the TypeName from the found row
            selectedType = rows(0)("TypeName").ToString()
        End If

        ' Return the selected type name
        Return selectedType
    End Function

    ''' <summary>
    ''' Returns the first matching VALUE, or "" when none matches. ID 0 hits the inserted "kein
    ''' Gewerk" row.
    ''' </summary>
    Private Function GetGewerkNameForGewerkId(gewerkId As Integer, dtGewerke As DataTable) As String
        Dim selectedGewerk As String = "" ' Initialize as empty
        ' Find the row where LOOKUPID equals the provided gewerkId
        Dim rows As DataRow() = dtGewerke.Select($"LOOKUPID = {gewerkId}")

        ' Check if any row is found
        If rows.Length > 0 Then
            ' Get the VALUE from the found row
            selectedGewerk = rows(0)("VALUE").ToString()
        End If

        ' Return the selected Gewerk name
        Return selectedGewerk
    End Function

    ''' <summary>
    ''' Enter starts the same search as the button.
    ''' </summary>
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            btnSearch_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' An emptied box resets the filter at once, while any other text waits for Enter or the
    ''' button.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        If String.IsNullOrWhiteSpace(txtSearch.Text) Then
            btnSearch_Click(sender, e)
        End If
    End Sub


End Class
