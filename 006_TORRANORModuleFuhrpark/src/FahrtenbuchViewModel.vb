' Shows the table rows returned by DBLayer.SelectFahrtenbuch for the currently selected element,
' and offers commands that open a dialog to add or edit a row. A selection arrives in one of two
' ways: the constructor replays the command history, or a later CommandExecutedEvent comes in.
' Both paths go through OnCommandExecuted, which resolves m_SelectedElement and then reloads the
' table in QueryFahrtenbuch. The new-entry command stays disabled until an element is set, and the
' edit command stays disabled until a row is selected.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core.Events
Imports ISH

Public Class FahrtenbuchViewModel
    Inherits ViewModelBase

#Region "Private Member"

    ''' <summary>
    ''' Token of the CommandExecutedEvent subscription made in the constructor.
    ''' </summary>
    Private m_Eventtoken As Prism.Events.SubscriptionToken


    Private m_Fahrtenbuch As DataTable
    Private m_SelectedFahrtenbuchEintrag As DataRowView

    Private m_CommandNewEntry As Prism.Commands.DelegateCommand(Of String)
    Private m_CommandEditEntry As Prism.Commands.DelegateCommand(Of String)

#End Region

#Region "Public Member"


    ''' <summary>
    ''' Exposes the default view of the current table, or Nothing when no element is selected. Any
    ''' assignment throws, so bindings must not write back to this property.
    ''' </summary>
    Public Property FahrtenbuchEintraege As DataView
        Get
            Return m_Fahrtenbuch?.DefaultView
        End Get
        Set(value As DataView)
            Throw New InvalidOperationException
        End Set
    End Property

    Public Property SelectedFahrtenbuchEintrag() As DataRowView
        Get
            Return m_SelectedFahrtenbuchEintrag
        End Get
        Set(value As DataRowView)
            ' Re-evaluating CanExecute here makes the edit command follow the row selection.
            m_SelectedFahrtenbuchEintrag = value
            m_CommandEditEntry.RaiseCanExecuteChanged()
        End Set
    End Property

    Public ReadOnly Property CommandNewEntry As Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandNewEntry
        End Get
    End Property

    Public ReadOnly Property CommandEditEntry As Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandEditEntry
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New(ByVal eventaggregator As Prism.Events.IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As Unity.IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New()

        m_Id = Guid.NewGuid().ToString()

        m_ds = ds
        m_Container = container
        m_AppSpace = appSpace
        m_Eventaggregator = eventaggregator
        ' The True argument makes Prism keep a strong reference to this handler, so the view model
        ' stays reachable while the subscription exists.
        m_Eventtoken = m_Eventaggregator.GetEvent(Of Events.CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, True)

        m_CommandNewEntry = New Prism.Commands.DelegateCommand(Of String)(AddressOf OnNewEntry, AddressOf OnCanNewEntry)
        m_CommandEditEntry = New Prism.Commands.DelegateCommand(Of String)(AddressOf OnEditEntry, AddressOf OnCanEditEntry)

        ' Replays a prior View or Edit command so the view opens on the element already chosen.
        ' The table is then loaded again unconditionally, which also sets it to Nothing when no
        ' element was found.
        CheckCommandHistory(m_AppSpace)
        QueryFahrtenbuch()
    End Sub

#End Region

#Region "Overridables"

    Protected Overrides Sub CheckCommandHistory(ByVal appSpace As ApplicationSpace)
        ' Only the first history entry keyed View or Edit counts. If its value is not a
        ' SingleEntryCommandParameter, the scan stops without selecting anything. A match is
        ' always replayed as a View command.
        For i = 0 To appSpace.CommandHistory.Count - 1
            If appSpace.CommandHistory(i).Key = "TORRANOR_Object_View" Or appSpace.CommandHistory(i).Key = "TORRANOR_Object_Edit" Then

                Dim param = TryCast(appSpace.CommandHistory(i).Value, SingleEntryCommandParameter)
                If param Is Nothing Then Exit For

                OnCommandExecuted(New CommandExecutedEventArgs(param, appSpace.GetCommand("TORRANOR_Object_View")))
                Exit For
            End If
        Next
    End Sub

    Protected Overrides Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        Try
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    ' A Param of another type throws InvalidCastException here. The catch below
                    ' logs it without showing a message.
                    Dim GUID = DirectCast(e.Param, SingleEntryCommandParameter).GUID
                    m_SelectedElement = DataElements.SelectElement(m_ds, GUID, "")
                    QueryFahrtenbuch()
            End Select
        Catch ex As Exception
            LogHandler.LogError(GetType(FahrtenbuchViewModel), "Fehler bei CommandExecuted", ex)
        End Try
    End Sub

#End Region

#Region "Private Funktionen"

    Private Sub QueryFahrtenbuch()
        Try
            If Not m_SelectedElement Is Nothing Then
                m_Fahrtenbuch = DBLayer.SelectFahrtenbuch(m_ds, m_SelectedElement.HID.ToString)
                ' Adds display columns to each freshly queried table. All four are filled row by
                ' row from the stored columns.
                m_Fahrtenbuch.Columns.Add("DATUM_VON_FORMATTED", GetType(String))
                m_Fahrtenbuch.Columns.Add("DATUM_BIS_FORMATTED", GetType(String))
                m_Fahrtenbuch.Columns.Add("DATUM_EINTRAG_FORMATTED", GetType(String))
                m_Fahrtenbuch.Columns.Add("GEFAHRENE_KILOMETER", GetType(Integer))
                Dim LastKilometers As Integer = 0
                For Each dr As DataRow In m_Fahrtenbuch.Rows
                    dr("DATUM_VON_FORMATTED") = ISH.BLL.FMCommon.FromX14Date(dr("DATUM_VON")).ToString("dd.MM.yyyy HH:mm")
                    dr("DATUM_BIS_FORMATTED") = ISH.BLL.FMCommon.FromX14Date(dr("DATUM_BIS")).ToString("dd.MM.yyyy HH:mm")
                    dr("DATUM_EINTRAG_FORMATTED") = ISH.BLL.FMCommon.FromX14Date(dr("DATUM_EINTRAG")).ToString("dd.MM.yyyy HH:mm")

                    ' The distance is the difference to the previous row's KILOMETER value, with 0
                    ' before the first row. Readings 1000, 1250, 1400 give 1000, 250, 150, so the
                    ' result depends on the order the rows come back in.
                    dr("GEFAHRENE_KILOMETER") = dr("KILOMETER") - LastKilometers
                    LastKilometers = dr("KILOMETER")
                Next
                ' Marks the computed values as unchanged, so the table shows no pending edits.
                m_Fahrtenbuch.AcceptChanges()

            Else
                m_Fahrtenbuch = Nothing
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FahrtenbuchViewModel), "Fehler beim Abfragen des Fahrtenbuches", ex)
        End Try

        ' These run outside the Try, so the view and the new-entry command refresh even after a
        ' failed query.
        OnPropertyChanged("FahrtenbuchEintraege")
        m_CommandNewEntry.RaiseCanExecuteChanged()
    End Sub

#End Region

#Region "Commands"

    Private Sub OnNewEntry(ByVal param As String)
        Try

            ' Each call resolves a new dialog view model from the container and passes it the
            ' selected element's HID.
            Dim dlg = FDialog.CreateDialog(Of NewFahrtenbuchEintrag)("Neuer Eintrag...", m_Container, False)
            dlg.UIPart.ViewModel = m_Container.Resolve(Of NewFahrtenbuchEintragViewModel)()
            DirectCast(dlg.UIPart.ViewModel, NewFahrtenbuchEintragViewModel).HID = m_SelectedElement.HID

            If dlg.ShowDialog Then
                ' After confirmation, the shared View command is executed again for the same
                ' element, instead of this class reloading the table itself.
                m_AppSpace.GetCommand("TORRANOR_Object_View").Execute(New SingleEntryCommandParameter(m_SelectedElement.HID, m_SelectedElement.GUID, m_SelectedElement))
            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(FahrtenbuchViewModel), "Fehler beim Öffnen.", ex)
        End Try

    End Sub

    Private Function OnCanNewEntry(ByVal param As String) As Boolean
        If m_SelectedElement Is Nothing Then Return False
        Return True
    End Function

    Private Sub OnEditEntry(ByVal param As String)
        Try

            ' Uses the same dialog and title as a new entry. Setting EntryId from the selected
            ' row's ID column is what distinguishes an edit.
            Dim dlg = FDialog.CreateDialog(Of NewFahrtenbuchEintrag)("Neuer Eintrag...", m_Container, False)
            dlg.UIPart.ViewModel = m_Container.Resolve(Of NewFahrtenbuchEintragViewModel)()
            DirectCast(dlg.UIPart.ViewModel, NewFahrtenbuchEintragViewModel).HID = m_SelectedElement.HID
            ' OnCanEditEntry guarantees a selected row here.
            DirectCast(dlg.UIPart.ViewModel, NewFahrtenbuchEintragViewModel).EntryId = m_SelectedFahrtenbuchEintrag("ID")

            If dlg.ShowDialog Then
                m_AppSpace.GetCommand("TORRANOR_Object_View").Execute(New SingleEntryCommandParameter(m_SelectedElement.HID, m_SelectedElement.GUID, m_SelectedElement))
            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(FahrtenbuchViewModel), "Fehler beim Öffnen.", ex)
        End Try

    End Sub

    Private Function OnCanEditEntry(ByVal param As String) As Boolean
        If m_SelectedFahrtenbuchEintrag Is Nothing Then Return False
        Return True
    End Function
#End Region


End Class
