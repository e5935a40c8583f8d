' Links one assignment, identified by AssignHID and AssignUID, to a single template order and
' shows that order's positions with editable Vorgabezeit values. LoadTemplateAuftrag finds the
' assigned order and loads its positions. It fills each position's Vorgabezeit from
' extended-assignment storage and its EinheitText from the unit table, then subscribes to row
' changes so edits are written back under a per-position key. The select and remove commands
' exclude each other through SelectedTemplateAuftrag, and each assign or remove ends with a
' reload. Both keys are still Nothing when the constructor loads, so LoadData must be called again
' after setting them.
Imports System.Type

Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Public Class ucAuftragTemplateAssignViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase
    ''' <summary>
    ''' Both names feed the security-policy lookups below, each joined with a fixed suffix.
    ''' </summary>
    Public Const ProvidedName As String = "ProzessDokumente"
    Public Const ProvidedNameShowVersicherung As String = "ProzessDokumenteShowVersicherung"

#Region "Properties"

    Private m_AuftragTemplatePosView As DataView
    Public Property AuftragTemplatePos As DataView
        Get
            Return m_AuftragTemplatePosView
        End Get
        Set(value As DataView)
            m_AuftragTemplatePosView = value
            OnPropertyChanged("AuftragTemplatePos")
        End Set
    End Property

    Private m_SelectedTemplateAuftrag As DataRowView
    Public Property SelectedTemplateAuftrag As DataRowView
        Get
            Return m_SelectedTemplateAuftrag
        End Get
        Set(value As DataRowView)
            m_SelectedTemplateAuftrag = value
            OnPropertyChanged("SelectedTemplateAuftrag")
        End Set
    End Property

    Private m_AssignUid As String
    Public Property AssignUID As String
        Get
            Return m_AssignUid
        End Get
        Set(value As String)
            m_AssignUid = value
            OnPropertyChanged("AssignUID")
        End Set
    End Property

    Private m_AssignHID As String
    Public Property AssignHID As String
        Get
            Return m_AssignHID
        End Get
        Set(value As String)
            m_AssignHID = value
            OnPropertyChanged("AssignHID")
        End Set
    End Property

    Private m_CommandSelectTemplateATV As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Public Property CommandSelectTemplateATV As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandSelectTemplateATV
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            m_CommandSelectTemplateATV = value
        End Set
    End Property

    Private m_CommandRemoveTemplateATV As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Public Property CommandRemoveTemplateATV As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandRemoveTemplateATV
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            m_CommandRemoveTemplateATV = value
        End Set
    End Property

    ''' <summary>
    ''' These are resolved as field initializers when the instance is created, before the
    ''' constructor body runs.
    ''' </summary>
    Private m_SecPolicy As Secure.Interface.ISecurityPolicy = GarlaRen.DRARALIOSecurityProvider.GetInheritedSecPolicy(ProvidedName & "_TORRANOR")
    Private m_SecPolicyShowVersicherung As Secure.Interface.ISecurityPolicy = GarlaRen.DRARALIOSecurityProvider.GetInheritedSecPolicy(ProvidedNameShowVersicherung & "_TORRANOR")
    ''' <summary>
    ''' Prefix for the per-position storage keys. For example, position ID 42 gives the key
    ''' "ATV_POS_TEMPL_VZ_42".
    ''' </summary>
    Public Const ATV_POS_TEMPL_VZ As String = "ATV_POS_TEMPL_VZ"

    Public Property TempVorlageAuftragNummer As String
    Public Property ZuwInfo As String

#End Region

#Region "Constructor"

    Public Sub New(eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, appSpace As ApplicationSpace, container As Unity.IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        ' CanExecute depends on SelectedTemplateAuftrag. Select is allowed only when no order is
        ' assigned, and remove only when one is.
        m_CommandSelectTemplateATV = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAssignAuftrag, AddressOf OnCanAssignAuftrag)
        m_CommandRemoveTemplateATV = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnRemoveAuftrag, AddressOf OnCanRemoveAuftrag)
        ' The commands must exist before this call, because LoadTemplateAuftrag calls
        ' RaiseCanExecuteChanged on both.
        Call LoadData()
        Call Me.CheckCommandHistory(appSpace)
    End Sub

#End Region

#Region "Event/Delegates"


#End Region

#Region "Methods"

    Public Sub LoadData()
        LoadTemplateAuftrag()
    End Sub

    Private Sub LoadTemplateAuftrag()
        Try
            Dim dt As DataTable
            Dim auftragID

            ' The handler is detached from the previous table so that edits to a replaced table no
            ' longer write back under the current keys.
            If Me.AuftragTemplatePos IsNot Nothing Then RemoveHandler AuftragTemplatePos.Table.RowChanged, AddressOf OnAuftragTemplatePosRowChanged

            ' In VB, Nothing compares equal to String.Empty, so both keys must hold real text.
            ' Otherwise the view is cleared.
            If AssignHID <> String.Empty AndAlso AssignUID <> String.Empty Then
                ' The assignment is looked up by the key "HID@UID". For example, HID "H1" and UID
                ' "U1" give "H1@U1".
                dt = ISH.BLL.FMAuftragsverwaltung.GetAssignedAuftrag(m_ds, "MTASSIGNUID", AssignUID, AssignHID & "@" & AssignUID)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Only the first assigned row is used.
                    auftragID = dt.Rows(0)("AuftragID")
                    SelectedTemplateAuftrag = ISH.BLL.FMAuftragsverwaltung.GetAuftragFromID(m_ds, auftragID)
                    Dim positionen As DataTable = ISH.BLL.FMAuftragsverwaltung.GetPositions(m_ds, auftragID.ToString)
                    Dim TabelleEinheiten As DataTable = ISH.BLL.FMAuftragsverwaltung.GetEinheiten(m_ds)

                    If positionen IsNot Nothing Then
                        ' EinheitText is added unconditionally, so the returned table must not
                        ' already contain it. Vorgabezeit is added only when it is missing.
                        positionen.Columns.Add("EinheitText", GetType(String))
                        If Not positionen.Columns.Contains("Vorgabezeit") Then positionen.Columns.Add("Vorgabezeit", GetType(String))
                        For Each row As DataRow In positionen.Rows
                            ' A stored value replaces Vorgabezeit only when the lookup returns
                            ' something other than Nothing.
                            Dim vz As Object = DBLayerWI.SelectErweiterteZuweisung(m_ds, New Guid(AssignUID), AssignHID, ATV_POS_TEMPL_VZ & "_" & row.Item("ID").ToString)
                            If vz IsNot Nothing Then row.Item("Vorgabezeit") = vz

                            If row.Item("EinheitId").ToString <> String.Empty Then
                                ' The filter is built by concatenation, so EinheitId must be a
                                ' value that can appear directly in the expression. For example,
                                ' EinheitId 3 gives "ID=3".
                                Dim suchzeilen As DataRow() = TabelleEinheiten.Select("ID=" & row.Item("EinheitId").ToString)
                                If suchzeilen.Length > 0 Then row.Item("EinheitText") = suchzeilen(0).Item("Einheit")
                            End If
                        Next
                        ' Accepting here makes the filled values count as originals rather than
                        ' pending edits.
                        positionen.AcceptChanges()

                        Me.AuftragTemplatePos = positionen.DefaultView
                        ' The handler is attached only after filling, so the fill loop itself
                        ' triggers no write-backs.
                        AddHandler positionen.RowChanged, AddressOf OnAuftragTemplatePosRowChanged
                    End If
                Else
                    AuftragTemplatePos = Nothing
                    SelectedTemplateAuftrag = Nothing
                End If
            Else
                AuftragTemplatePos = Nothing
                SelectedTemplateAuftrag = Nothing
            End If

            ' SelectedTemplateAuftrag may have changed, so both commands re-evaluate whether they
            ' can run.
            m_CommandRemoveTemplateATV.RaiseCanExecuteChanged()
            m_CommandSelectTemplateATV.RaiseCanExecuteChanged()
        Catch ex As Exception
            ' Errors are shown, not rethrown, and properties set before the failure keep their new
            ' values.
            ISH.LogHandler.ShowError(GetType(ucVertragAssignView), "Fehler beim Laden der Verträge. " & ex.Message, ex)
        End Try
    End Sub

    Private Sub OnAuftragTemplatePosRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If e.Row IsNot Nothing Then
            ' This fires for a change to any column of the row, and it stores Vorgabezeit as text
            ' under that position's key. A DBNull value becomes an empty string.
            DBLayerWI.SetErweiterteZuweisung(m_ds, New Guid(AssignUID), AssignHID, ATV_POS_TEMPL_VZ & "_" & e.Row.Item("ID").ToString, e.Row.Item("Vorgabezeit").ToString)
        End If
    End Sub

    Public Sub Row_DoubleClick()
        If m_SelectedTemplateAuftrag IsNot Nothing Then
            ' Opens the selected order in another plugin, using its AutoID.
            ISH.PlugInLib.PlugInManager.PluginSwitch.SwitchPluginProzessDokumente(m_SelectedTemplateAuftrag("AutoID"))
        End If
    End Sub

    Private Function OnCanAssignAuftrag(param As Object) As Boolean
        Return (SelectedTemplateAuftrag Is Nothing)
    End Function

    Private Sub OnAssignAuftrag(param As Object)
        Try
            ' Each entry gives a column name, header, data field, width and auto-size mode for the
            ' selection dialog.
            Dim columns As New ISH.BLL.dtSpalten
            columns.AddNeueSpalte("colAuftragsnummer", "Auftragsnummer", "sort", 120, System.Windows.Forms.DataGridViewAutoSizeColumnMode.None)
            columns.AddNeueSpalte("colAuftragsKurztitel", "Auftragstitel", "kurztitel", 200, System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill)
            columns.AddNeueSpalte("colAuftragsnrIntern", "Auftragsnummer-Intern", "auftragsnummer", 100, System.Windows.Forms.DataGridViewAutoSizeColumnMode.None)
            columns.AddNeueSpalte("colAuftragsnrintern", "Nummer-Intern", "NummerIntern", 100, System.Windows.Forms.DataGridViewAutoSizeColumnMode.None)

            Dim auftrage As DataTable = ISH.BLL.FMAuftragsverwaltung.GetAuftragAndPositionsForSelection(m_ds, True)
            Dim AuswahlAuftrag As New ISH.BLL.FAuswahl(m_ds, "Auswahl Auftrag", Nothing, "Auftragsauswahl", auftrage, columns, "id")
            AuswahlAuftrag.ShowButtonZuweisungEntfernen = True
            AuswahlAuftrag.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            AuswahlAuftrag.Icon = Nothing
            ' Only OK assigns anything. The reload then refreshes the positions, the selection and
            ' the command states.
            If AuswahlAuftrag.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' AuswahlID is the chosen row's value from the dialog's key column "id".
                ISH.BLL.FMAuftragsverwaltung.AssignHID(m_ds, AuswahlAuftrag.AuswahlID, AssignHID & "@" & AssignUID, "MTASSIGNUID", AssignUID)
                LoadTemplateAuftrag()
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ucAuftragTemplateAssignViewModel), "Fehler beim zuweisen des Vorlageauftrages.", ex)
        End Try

    End Sub

    Private Function OnCanRemoveAuftrag(param As Object) As Boolean
        Return (SelectedTemplateAuftrag IsNot Nothing)
    End Function

    Private Sub OnRemoveAuftrag(parama As Object)
        Try

            ' The assignment is deleted only after the user answers Yes.
            If MsgBox("Wollen Sie die Zuweisung zu dem Vorlageauftrag wirklich löschen?", vbQuestion + vbYesNo, "Zuweisung löschen...") = vbYes Then
                ISH.BLL.FMAuftragsverwaltung.DeleteAssignedHID(m_ds, SelectedTemplateAuftrag.Item("ID"), AssignHID & "@" & AssignUID, "MTASSIGNUID", AssignUID)
                ' The selection is cleared first, and the reload sets it again only if an
                ' assignment still exists.
                SelectedTemplateAuftrag = Nothing
                LoadTemplateAuftrag()
            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ucAuftragTemplateAssignViewModel), "Fehler beim lösen des Vorlageauftrages.", ex)
        End Try
    End Sub

#End Region

End Class
