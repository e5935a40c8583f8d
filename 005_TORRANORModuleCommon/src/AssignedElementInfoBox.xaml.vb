' Shows a text about what is assigned to the selected element. The selected element comes from
' view or edit commands, either live through the event aggregator or by replaying a matching entry
' from the application's command history when the control is constructed or loaded again. ShowInfo
' reads the assignment type, ancestor level and info query from the attached region configuration.
' It walks up the element's HID, finds the assigned elements, and runs the info query. The
' subscription is dropped on Unloaded and restored on Loaded.
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ApplicationSpace
Imports TORRANOR.Framework.Core.Events
Imports ISH
Imports Microsoft.Practices.Prism.Events

Public Class AssignedElementInfoBox
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace
    Private m_Image As TORRANORImageAssign
    Private m_Region As RegionAddedEventArgs
    Private m_Eventaggregator As IEventAggregator
    ''' <summary>
    ''' Non-null exactly while subscribed; Loaded and Unloaded use it to avoid subscribing twice.
    ''' </summary>
    Private m_Eventtoken As SubscriptionToken
    Private m_SelectedElement As PIDXEntry
    Public Property Region As RegionAddedEventArgs
        Get
            Return m_Region
        End Get
        Set(value As RegionAddedEventArgs)
            m_Region = value
            ' Assigning the region refreshes the displayed text at once.
            ShowInfo()
        End Set
    End Property

    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace, eventaggregator As IEventAggregator)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        m_ds = ds
        m_AppSpace = appSpace
        m_Eventaggregator = eventaggregator
        ' Passing True makes Prism keep a strong reference, so this control stays alive until
        ' Unloaded removes the subscription.
        m_Eventtoken = eventaggregator.GetEvent(Of Events.CommandExecutedEvent)().Subscribe(AddressOf OnCommandExecuted, True)
        Me.CheckCommandHistory(m_AppSpace)
    End Sub

    Private Sub CheckCommandHistory(ByVal appSpace As ApplicationSpace)
        For i = 0 To appSpace.CommandHistory.Count - 1
            ' Only the first view or edit entry is used, and it is replayed as a View command. A
            ' null parameter ends the search without any replay.
            If appSpace.CommandHistory(i).Key = "TORRANOR_Object_View" Or appSpace.CommandHistory(i).Key = "TORRANOR_Object_Edit" Then
                Dim p As SingleEntryCommandParameter = CType(appSpace.CommandHistory(i).Value, SingleEntryCommandParameter)
                If p Is Nothing Then Exit For
                OnCommandExecuted(New CommandExecutedEventArgs(p, appSpace.GetCommand("TORRANOR_Object_View")))
                Return
            End If
        Next
    End Sub

    Private Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        Try
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    ' Only the GUID is taken from the parameter; the element itself is reloaded
                    ' from the data source.
                    Dim guid As String = CType(e.Param, SingleEntryCommandParameter).GUID
                    m_SelectedElement = DataElements.SelectElement(m_ds, guid, "")
                    ShowInfo()
            End Select
        Catch ex As Exception
            LogHandler.LogError(GetType(ImagePresenter), "Fehler bei CommandExecuted", ex)
        End Try
    End Sub
    Private Sub AssignedElementInfoBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Unloaded clears the token, so loading again resubscribes and replays history to catch
        ' commands missed meanwhile.
        If m_Eventtoken Is Nothing Then
            m_Eventtoken = m_Eventaggregator.GetEvent(Of Events.CommandExecutedEvent)().Subscribe(AddressOf OnCommandExecuted, True)
            Me.CheckCommandHistory(m_AppSpace)
        End If
        Me.ShowInfo()
    End Sub

    Private Sub AssignedElementInfoBox_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If m_Eventtoken IsNot Nothing Then
            m_Eventaggregator.GetEvent(Of Events.CommandExecutedEvent)().Unsubscribe(m_Eventtoken)
            m_Eventtoken = Nothing
        End If
    End Sub

    Private Sub ShowInfo()
        Try
            If m_SelectedElement Is Nothing Then Exit Sub
            Dim m_regioncfg As String = DependencyObjectHelper.GetAttachedPropertyValue(Me, TORRANORRegionManager.RegionConfigProperty)
            ' The default text is set before the configuration check, so an empty configuration
            ' leaves it visible.
            txtIfno.Text = "keine Zuweisung gefunden."
            If m_regioncfg = String.Empty Then Exit Sub
            Dim a_AssignTypename As String = ""
            Dim a_AnchestorLevel As String = "0"
            Dim a_InfoQuery As String = ""
            ' Entries are key=value pairs separated by semicolons, with keys matched
            ' case-insensitively and unknown keys ignored. A value keeps any further '=' signs but
            ' cannot contain ';'. An entry without '=' makes Substring throw, which ends in the
            ' catch block.
            For Each prm As String In m_regioncfg.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                Dim Key = prm.Substring(0, prm.IndexOf("="))
                Dim value = prm.Substring(prm.IndexOf("=") + 1)
                Select Case Key.ToLower
                    Case "assigntypekey"
                        a_AssignTypename = value
                    Case "anchestorlevel"
                        a_AnchestorLevel = value
                    Case "infoquery"
                        a_InfoQuery = value
                End Select
            Next
            Dim At = DataElements.SelectAssignTypes(m_ds, New Guid?(m_AppSpace.Id))
            If At IsNot Nothing Then
                ' The assignment type is found by exact NAME match; with no match, the default
                ' text stays.
                Dim tmp = At.Select("NAME='" & a_AssignTypename & "'")
                If tmp.Length > 0 Then
                    Dim Ethyp As HID = m_SelectedElement.HID
                    ' The level counts upward. Example: an element at level 4 with AnchestorLevel
                    ' 1 asks for its parent at level 3; the default of 0 keeps the element's own
                    ' level.
                    Ethyp = HID.GetHIDParent(CStr(Ethyp), CInt(Ethyp.Level - CDbl(a_AnchestorLevel)))
                    If Ethyp IsNot Nothing AndAlso Ethyp.Value IsNot Nothing Then
                        Dim elements As DataTable = DataElements.SelectAssignedElements(m_ds, m_AppSpace, CType(tmp(0)("ID"), Guid), New String() {Ethyp.ToString}, DataElements.Side.Left, False)
                        If elements IsNot Nothing Then
                            If elements.Rows.Count > 0 Then
                                ' The query gets @id1 as the selected element's own HID, not the
                                ' ancestor's, and @id2 as ID2 of the first assigned row only.
                                Dim prm(1) As System.Data.Common.DbParameter
                                prm(0) = m_ds.GetNewParameter("@id1", m_SelectedElement.HID.ToString)
                                prm(1) = m_ds.GetNewParameter("@id2", elements.Rows(0)("ID2"))
                                Dim info As String = m_ds.GetValue(a_InfoQuery, prm)
                                txtIfno.Text = info
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(AssignedElementInfoBox), "Fehler beim anzeigen der Zuweisungsinformationen.", ex)
        End Try
    End Sub


End Class
