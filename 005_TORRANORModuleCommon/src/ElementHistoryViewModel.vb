' Loads and displays the change history of the selected element. The refresh command runs a
' table-valued database query keyed by the element's GUID. Each row is then rewritten in memory: a
' German display text is built from TYPE and ACTION, field names and values get their object-type
' display forms, numeric states become labels, and the updating user is resolved to a name. The
' result is published as HistData, and its presence enables the clipboard command that exports the
' table as tab-separated text. Running the object view or edit command clears the loaded history
' and resets the summary text.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity

Public Class ElementHistoryViewModel
    Inherits ViewModelBase

    Private m_HistData As DataView
    ''' <summary>
    ''' Bound to the history grid; setting it to Nothing empties the view. The clipboard command's
    ''' CanExecute reads this value, so every assignment site also calls RaiseCanExecuteChanged.
    ''' </summary>
    Public Property HistData As DataView
        Get
            Return m_HistData
        End Get
        Set(value As DataView)
            m_HistData = value
            OnPropertyChanged("HistData")
        End Set
    End Property

    ''' <summary>
    ''' Resolved from the active project on every access, so each query in this class goes to
    ''' whichever project is active at that moment.
    ''' </summary>
    Private ReadOnly Property DS As ISH.XMLStructure.ISHDataSource
        Get
            Return ISH.XMLStructure.XMLProject.ActiveProject.DefaultDataSource
        End Get
    End Property

    ''' <summary>
    ''' Command um die Historie zu aktualisieren
    ''' </summary>
    Private m_CommandRefreshSummary As DelegateCommand(Of Object)
    Public ReadOnly Property CommandRefreshSummary As DelegateCommand(Of Object)
        Get
            Return m_CommandRefreshSummary
        End Get
    End Property

    ''' <summary>
    ''' Status text shown above the history; it is reset to this initial text whenever the object
    ''' view or edit command runs.
    ''' </summary>
    Private m_SummaryInfo As String = "Es wurden noch keine Daten abgefragt."
    Public ReadOnly Property SummaryDataInfo As String
        Get
            Return m_SummaryInfo
        End Get
    End Property
    Private m_PosSummarySum As String = "keine Summe"
    Public ReadOnly Property PosSummarySum As String
        Get
            Return m_PosSummarySum
        End Get
    End Property

    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' The clipboard command is available only while HistData is not Nothing.
        m_CommandClipboard = New DelegateCommand(Of Object)(AddressOf OnClipboard, Function(param As Object) HistData IsNot Nothing)
        m_CommandRefreshSummary = New DelegateCommand(Of Object)(AddressOf OnRefreshSummary, AddressOf OnCanRefreshSummary)

    End Sub

    ''' <summary>
    ''' Handles the object view and edit commands, except in a template region, by dropping the
    ''' previous history. The explicit HistData notification repeats the one raised by the setter,
    ''' and the clipboard command is re-evaluated so it becomes disabled.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        If Not Me.IsTemplateRegion AndAlso (e.Command.Name = "TORRANOR_Object_View" Or e.Command.Name = "TORRANOR_Object_Edit") Then

            HistData = Nothing
            m_SummaryInfo = "Es wurden noch keine Daten abgefragt."

            OnPropertyChanged("SummaryDataInfo")
            OnPropertyChanged("HistData")
            Me.CommandClipboard.RaiseCanExecuteChanged()
        End If
    End Sub

    ''' <summary>
    ''' GetData sets HistData before the timestamp is written, even when the query failed or
    ''' returned early. The summary therefore records when the query ran, not whether it succeeded,
    ''' e.g. "Daten abgefragt am 05.03.2024 14:07".
    ''' </summary>
    Private Sub OnRefreshSummary(param As Object)
        GetData()

        m_SummaryInfo = "Daten abgefragt am " & Now.ToString("dd.MM.yyyy HH:mm")

        OnPropertyChanged("SummaryDataInfo")
        Me.CommandClipboard.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Refreshing is blocked in template regions, where no real element is shown.
    ''' </summary>
    Private Function OnCanRefreshSummary(param As Object) As Boolean
        If IsTemplateRegion Then Return False
        Return True
    End Function

    ''' <summary>
    ''' holt die Daten von der Datenbank
    ''' </summary>
    Private Sub GetData()
        Dim view As DataView = Nothing
        Try
            ' An early Exit Sub still runs the Finally block, so without a selection or the
            ' database function, HistData becomes Nothing.
            If m_SelectedElement Is Nothing OrElse Not ISH.BLL.FMCommon.ExistsDbObject(DS, "[ISH_TORRANOR].[Element_History]") Then Exit Sub

            Dim ConvPNR As New PNRNameConverter, convst As New ISH.BLL.StatusTextConverter

            Dim sql As String = "select * from [ISH_TORRANOR].[Element_History](@uid) order by updatedate desc"
            ' The function takes the element GUID and returns rows newest first; each row is read
            ' through the columns TYPE, ACTION, name, oldvalue, newvalue and updateuser.
            Dim dt As DataTable = DS.RunQuery(sql, DS.GetNewParameter("@uid", m_SelectedElement.GUID))


            ' These display columns are added only if the query did not return them, so the loop
            ' below can always write to them.
            If Not dt.Columns.Contains("DisplayName") Then
                dt.Columns.Add("DisplayName")
            End If

            If Not dt.Columns.Contains("updateusername") Then
                dt.Columns.Add("updateusername")
            End If

            Dim torranor_type As ObjectType = Nothing
            ' The object type is needed only to translate field names and values of element
            ' updates; if it cannot be found, those rows keep their raw names and values.
            If m_AppSpace Is Nothing OrElse m_AppSpace.ObjectTypes Is Nothing OrElse Not m_AppSpace.ObjectTypes.ContainsKey(m_SelectedElement.TypeId) Then
            Else
                torranor_type = m_AppSpace.ObjectTypes(m_SelectedElement.TypeId)
            End If


            For Each dr As DataRow In dt.Rows

                ' Builds DisplayName in two steps. Element and atv get a prefix here plus an
                ' action suffix below, e.g. TYPE "Element" with ACTION "Updated" gives "Element
                ' geändert". "mt" gets its suffix inside this branch, and "document" has fixed
                ' text.
                Select Case dr("TYPE").ToString.ToLower
                    Case "element" : dr("DisplayName") = "Element "
                    Case "document" : dr("DisplayName") = "Dokument hinzugefügt"
                    Case "atv"
                        dr("DisplayName") = "Auftrag "
                    Case "mt"
                        dr("DisplayName") = "Wartung "

                        Select Case dr("ACTION").ToString.ToLower
                            Case "created" : dr("DisplayName") &= "gestartet"
                            Case "state" : dr("DisplayName") &= "Statusänderung"
                        End Select
                End Select

                ' Document and mt rows are excluded because their text is already complete;
                ' without this check an mt state row would read "Wartung
                ' StatusänderungStatusänderung".
                If Not (dr("TYPE").ToString.ToLower = "document" OrElse dr("TYPE").ToString.ToLower = "mt") Then
                    Select Case dr("ACTION").ToString.ToLower
                        Case "created" : dr("DisplayName") &= "erstellt"
                        Case "updated" : dr("DisplayName") &= "geändert"
                        Case "state" : dr("DisplayName") &= "Statusänderung"
                    End Select
                End If


                If dr("TYPE").ToString.ToLower = "element" And dr("ACTION").ToString.ToLower = "updated" Then
                    If torranor_type IsNot Nothing Then
                        ' The stored field name may be wrapped in brackets, e.g. "[Bezeichnung]"
                        ' becomes "Bezeichnung", which is the key for the type's field lookup.
                        Dim namefield As String = dr("name").ToString.TrimStart("[").TrimEnd("]")
                        If torranor_type.HasFields AndAlso Not torranor_type.Field(namefield) Is Nothing Then
                            Dim fd As ObjectTypeFieldDefinition = torranor_type.Field(namefield)
                            dr("name") = fd.DisplayName

                            If fd.ConverterInstance IsNot Nothing Then
                                ' Old and new values are passed through the field's own converter,
                                ' so the history shows them the same way the field is shown in the
                                ' form.
                                dr("oldvalue") = fd.ConverterInstance.Convert(dr("oldvalue"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                                dr("newvalue") = fd.ConverterInstance.Convert(dr("newvalue"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                            End If

                        End If
                    End If
                End If

                If dr("TYPE").ToString.ToLower = "element" And dr("ACTION").ToString.ToLower = "state" Then
                    ' A DBNull state becomes Nothing before the comparison, so it cannot make the
                    ' integer case test fail. Codes other than the three listed are left
                    ' unchanged.
                    Select Case If(IsDBNull(dr("oldvalue")), Nothing, dr("oldvalue"))
                        Case 10 : dr("oldvalue") = "Aktiv"
                        Case 20 : dr("oldvalue") = "Inaktiv"
                        Case 30 : dr("oldvalue") = "Gelöscht"
                    End Select
                    Select Case If(IsDBNull(dr("newvalue")), Nothing, dr("newvalue"))
                        Case 10 : dr("newvalue") = "Aktiv"
                        Case 20 : dr("newvalue") = "Inaktiv"
                        Case 30 : dr("newvalue") = "Gelöscht"
                    End Select
                End If

                ' Maintenance states use their own code table, where 90 rather than 30 is the last
                ' listed state.
                If dr("TYPE").ToString.ToLower = "mt" And dr("ACTION").ToString.ToLower = "state" Then
                    Select Case If(IsDBNull(dr("oldvalue")), Nothing, dr("oldvalue"))
                        Case 10 : dr("oldvalue") = "Offen"
                        Case 20 : dr("oldvalue") = "Abgebrochen"
                        Case 90 : dr("oldvalue") = "Abgeschlossen"
                    End Select
                    Select Case If(IsDBNull(dr("newvalue")), Nothing, dr("newvalue"))
                        Case 10 : dr("newvalue") = "Offen"
                        Case 20 : dr("newvalue") = "Abgebrochen"
                        Case 90 : dr("newvalue") = "Abgeschlossen"
                    End Select
                End If

                ' Order states are translated by the shared status text converter instead of an
                ' inline table.
                If dr("TYPE").ToString.ToLower = "atv" And dr("ACTION").ToString.ToLower = "state" Then
                    dr("oldvalue") = convst.Convert(dr("oldvalue"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                    dr("newvalue") = convst.Convert(dr("newvalue"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                End If

                If Not IsDBNull(dr("updateuser")) Then
                    ' Each row with an updating user costs a separate lookup of that user's PNR,
                    ' which the PNR converter then formats for display.
                    dr("updateusername") = ConvPNR.Convert(ISH.BLL.FMCommon.GetPNRbyUID(DS, CInt(dr("updateuser"))), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                End If


            Next

            view = dt.DefaultView

        Catch ex As Exception
            ' Errors are only logged. View stays Nothing, so the Finally block clears the grid
            ' instead of showing a half-processed table.
            ISH.LogHandler.LogError(GetType(ElementHistoryViewModel), "Fehler beim Abfragen der Daten.", ex)
        Finally
            HistData = view
            If HistData IsNot Nothing Then
                ' Clears any row filter on the view so that all history rows are visible.
                HistData.RowFilter = Nothing
            End If
        End Try

    End Sub

#Region "Hilfsfunktionen"
    ''' <summary>
    ''' Adds a numeric KostenNum column and replaces the semicolon-separated PNR lists in Bearbeiter
    ''' and Auftraggeber with person IDENTs. For example, "123;456" becomes "ABC, DEF". PNRs without
    ''' a matching person are skipped. If an error occurs, for example because KostenNum already
    ''' exists, the outer Catch ends processing and the view is returned as it is.
    ''' </summary>
    Private Function AddPerson(datatable As DataTable) As DataView
        Try
            datatable.Columns.Add("KostenNum", GetType(Double))
            For Each dr As DataRow In datatable.Rows
                Try
                    ' Missing or unconvertible costs count as 0, so the numeric column never holds
                    ' DBNull.
                    If IsDBNull(dr("Kosten")) Then
                        dr("KostenNum") = 0
                    Else
                        dr("KostenNum") = CType(dr("Kosten"), Double)
                    End If
                Catch ex As Exception
                    dr("KostenNum") = 0
                End Try


                Dim bearbeiter As String = ""
                For Each s As String In dr("BearbeiterPNR").ToString.Split(";")
                    If s <> String.Empty Then
                        Dim sql As String = "SELECT RTRIM(IDENT) as IDENT FROM T_FMS_Person WHERE PNR = @pnr"
                        Dim dt As DataTable = DS.RunQuery(sql, DS.GetNewParameter("@pnr", s))
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            bearbeiter &= dt.Rows(0)("IDENT").ToString & ", "
                        End If
                    End If
                Next

                ' Trims the trailing ", " left by the join. A row with no resolvable PNR gets an
                ' empty string.
                dr("Bearbeiter") = bearbeiter.TrimEnd(", ".ToCharArray)

                Dim auftraggeber As String = ""
                For Each s As String In dr("Auftraggeber").ToString.Split(";")
                    If s <> String.Empty Then
                        Dim sql As String = "SELECT RTRIM(IDENT) as IDENT FROM T_FMS_Person WHERE PNR = @pnr"
                        Dim dt As DataTable = DS.RunQuery(sql, DS.GetNewParameter("@pnr", s))
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            auftraggeber &= dt.Rows(0)("IDENT").ToString & ", "
                        End If
                    End If
                Next

                dr("Auftraggeber") = auftraggeber.TrimEnd(", ".ToCharArray)

            Next

        Catch ex As Exception

        End Try

        Return datatable.DefaultView
    End Function
#End Region

#Region "Kopieren in die Zwischenablage"

    Private m_CommandClipboard As DelegateCommand(Of Object)
    Public ReadOnly Property CommandClipboard As DelegateCommand(Of Object)
        Get
            Return m_CommandClipboard
        End Get
    End Property

    ''' <summary>
    ''' Builds tab-separated text with a header row of upper-cased column names and one line per
    ''' row. It reads the underlying table, so it uses table order and ignores any filter or sort on
    ''' the view. With an empty table, nothing is copied and no message appears.
    ''' </summary>
    Private Sub OnClipboard(param As Object)
        Try
            Dim s As String = ""

            Dim dt As DataTable = HistData.Table
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                'Überschrift 
                For Each dc As DataColumn In dt.Columns
                    s &= dc.ColumnName.ToUpper & vbTab
                Next

                ' Removes the tab after the last column before ending each line.
                s = s.TrimEnd(vbTab) & vbNewLine

                For Each dr As DataRow In dt.Rows
                    For Each dc As DataColumn In dt.Columns
                        s &= dr(dc.ColumnName) & vbTab
                    Next

                    s = s.TrimEnd(vbTab) & vbNewLine
                Next

                ISH.Utilites.Clipboard.SetText(s)

                'meldung
                MsgBox("Speichern in die Zwischenablage war efolgreich.", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            ' Errors are shown to the user rather than only logged, because the export was started
            ' by a user action.
            ISH.LogHandler.ShowError(GetType(ElementHistoryViewModel), " " & ex.Message, ex)
        End Try
    End Sub
#End Region

End Class
