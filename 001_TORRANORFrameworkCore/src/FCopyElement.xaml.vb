' A WPF dialog that copies a selected element, and optionally its sub-elements, under a
' destination element and then writes follow-up data onto each copy: location, number,
' configuration, store assignment and main user. The constructor takes the source from the most
' recent selection in the command history and proposes a key, name and number. While the window is
' open it listens for executed selection commands, and OnCommandExecuted turns each new selection
' into a destination and a validity flag. cmdOK_Click runs the checks in a fixed order and
' performs one copy or a numbered series of copies. The subscription is released when the window
' closes.
Imports System.Windows
Imports System.ComponentModel
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports ISH.BLL
Imports ISH.PlugInLib

Public Class FCopyElement
    Inherits Window
    ''' <summary>
    ''' Data source passed to every DataElements and DBLayerITDoc call in the dialog.
    ''' </summary>
    Dim m_ds As ISH.XMLStructure.ISHDataSource
    Dim m_AppSpace As ApplicationSpace
    ''' <summary>
    ''' HID of the element being copied; it stays Nothing when no selection was found, and
    ''' cmdOK_Click then skips the copy.
    ''' </summary>
    Dim m_CopySource As HID = Nothing
    ''' <summary>
    ''' Parent HID under which copies are created; OnCommandExecuted sets it and never clears it.
    ''' </summary>
    Dim m_CopyDest As HID = Nothing
    Dim m_SourceEntry As PIDXEntry
    Dim m_EventToken As Microsoft.Practices.Prism.Events.SubscriptionToken
    Dim m_Eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator
    ''' <summary>
    ''' Shared across all instances, so the store table is queried only once per process and later
    ''' dialogs reuse it.
    ''' </summary>
    Private Shared m_LagerTable As System.Data.DataTable
    ''' <summary>
    ''' Last selected destination entry; the copy steps read its HIDTypeId and Name to decide
    ''' whether to write a Konfiguration value.
    ''' </summary>
    Private m_DestinationEntry As PIDXEntry

    ''' <summary>
    ''' Reset to False on every selection event and set to True only by a destination that passes
    ''' the check; cmdOK_Click refuses to copy while it is False.
    ''' </summary>
    Property m_DestinationValid As Boolean = False
    ''' <summary>
    ''' Holds the number typed before ChkNummerNULL was checked so that unchecking can restore it.
    ''' </summary>
    Dim m_NummerText As String = String.Empty

#Region "Constructor / Load"
    Public Sub New(ByVal container As Unity.IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal ds As ISH.XMLStructure.ISHDataSource, eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, regionmanager As Microsoft.Practices.Prism.Regions.IRegionManager)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_ds = ds
        m_AppSpace = appSpace
        m_Eventaggregator = eventaggregator
        ' False makes Prism hold a strong reference to the handler, so the subscription lasts
        ' until FCopyElement_Closing unsubscribes it.
        m_EventToken = eventaggregator.GetEvent(Of TORRANOR.Framework.Core.Events.CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, False)

        ' Prüfen ob Element selektiert ist
        Dim commandParam As SingleEntryCommandParameter = Nothing
        ' Takes the first history entry whose key is one of the three selection commands and uses
        ' its parameter as the copy source.
        For Each h As KeyValuePair(Of String, Object) In appSpace.CommandHistory
            If h.Key = "TORRANOR_Object_Edit" OrElse h.Key = "TORRANOR_Object_View" OrElse h.Key = "TORRANOR_SelectInObjectTree" Then
                commandParam = CType(h.Value, SingleEntryCommandParameter)
                Exit For
            End If
        Next

        If commandParam Is Nothing Then
            MsgBox("Bitte wählen Sie zuerst ein Element aus das Sie kopieren wollen.", MsgBoxStyle.Exclamation, "Element kopieren...")
            Me.Close()
        Else
            ' Shows the recursive name path joined with " - ", followed by the source HID in
            ' brackets.
            lblCopySource.Text = DataElements.SelectRecursiveNameFromElement(ds, commandParam.HID, " - ") & " (" & commandParam.HID.ToString & ")"

            Dim type As ObjectType = appSpace.ObjectTypes(commandParam.PIDXEntry.TypeId)
            ' A key is proposed only when the type defines a NewHid rule. The user may edit it
            ' only with the TORRANOR_AlterNewHID permission.
            If type.NewHid <> String.Empty Then
                txtNewHid.Text = type.GetNewHid(m_ds, "")
                If Not m_AppSpace.CanCommandExecute("TORRANOR_AlterNewHID", Nothing) Then
                    txtNewHid.IsReadOnly = True
                End If
            End If


            ' The name proposal uses Name when NameWE is literally "name" (ignoring case);
            ' otherwise it uses NameWE.
            txtNewName.Text = If(commandParam.PIDXEntry.NameWE.ToLower = "name", commandParam.PIDXEntry.Name, commandParam.PIDXEntry.NameWE)
            m_SourceEntry = commandParam.PIDXEntry
            m_CopySource = commandParam.HID

            ' Get Nummer
            txtNummer.Text = GetNextNummer(commandParam.PIDXEntry.TypeId)

        End If

        ' Fills the shared store table once; later windows reuse the cached rows.
        If m_LagerTable Is Nothing Then
            m_LagerTable = DBLayerITDoc.SelectLager(m_ds)
        End If

    End Sub

    Private Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        ' Prüfen ob das Element im Zielverzeichnis Kopiert bzw. verschoben darf.
        ' Folgende Abfragen werden durchgeführt:
        ' 1. Ist das Objekt ein Verzeichnis dann muss an der Position ein Standort oder Konfiguration stehen dann ist es valid.
        ' 2. Ist das Objekt eine Konfiguration, dann muss es die gleiche dataTemplate haben, dann ist es valid.

        ' Ist im Vorfeld nicht zulässig
        m_DestinationValid = False

        ' Any exception is logged and leaves m_DestinationValid False, unless it was already set
        ' to True before the failure.
        Try
            If e.Command.Name = "TORRANOR_Object_Edit" OrElse e.Command.Name = "TORRANOR_Object_View" OrElse e.Command.Name = "TORRANOR_SelectInObjectTree" Then
                m_DestinationEntry = CType(e.Param, SingleEntryCommandParameter).PIDXEntry

                ' For HIDTypeId 2 or 3 the copy does not go under the selected entry. It goes
                ' under the real view parent of the source, while the selection only supplies the
                ' location. For type 3 that location is the parent of the selected HID, so a
                ' selection "A-B-C" sets RKVID "A-B".
                If m_DestinationEntry.HIDTypeId = 2 OrElse m_DestinationEntry.HIDTypeId = 3 Then
                    Dim parent As System.Data.DataRow = DataElements.GetRealViewParent(m_ds, m_SourceEntry.GUID)
                    Dim destHID As String = m_DestinationEntry.HID.ToString
                    If m_DestinationEntry.HIDTypeId = 3 Then
                        destHID = New HID(destHID).Parent.ToString
                    End If
                    standort.RKVID = destHID
                    ' The destination is valid only when the source has a real view parent; that
                    ' parent's HID becomes the copy target.
                    If Not parent Is Nothing Then
                        m_DestinationValid = True
                        m_CopyDest = New HID(parent.Item("HID").ToString)
                    End If
                Else
                    ' Any other type is valid only when source and destination share the same
                    ' template, and the copy then goes directly under the selected HID.
                    If DataElements.IsSameTemplate(m_ds, m_SourceEntry.GUID, m_DestinationEntry.GUID) Then
                        m_DestinationValid = True
                        m_CopyDest = CType(e.Param, SingleEntryCommandParameter).HID
                    End If
                End If

                ' The label keeps showing the previous destination when this selection produced
                ' none, because m_CopyDest is never reset here.
                If m_CopyDest IsNot Nothing Then
                    lblCopyDest.Text = DataElements.SelectRecursiveNameFromElement(m_ds, m_CopyDest, " - ") & " (" & m_CopyDest.ToString & ")"
                End If
            End If
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(FCopyElement), ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Validate"
    ''' <summary>
    ''' Checks run in this order: not empty, no "-", key not already taken, key assigned to the
    ''' user, and TORRANOR_Object_New allowed for the key. The first failure shows its message and
    ''' stops. A "-" is refused because it joins HID levels: destination "A-B" and key "X" are
    ''' checked as "A-B-X".
    ''' </summary>
    Private Function ValidateNewHid() As Boolean
        Dim result As Boolean
        If txtNewHid.Text = String.Empty Then
            MsgBox("Neuer Elementschlüssel darf nicht leer sein.", MsgBoxStyle.Exclamation, "Element kopieren...")
            result = False
        ElseIf txtNewHid.Text.Contains("-") Then
            MsgBox("Elementschlüssel darf nicht das Zeichen '-' enthalten.", MsgBoxStyle.Exclamation, "Element kopieren...")
            result = False
        Else
            Dim newHid As HID = New HID((If(m_CopyDest Is Nothing, "", m_CopyDest.ToString & "-")) & txtNewHid.Text)
            If Not DataElements.SelectElement(m_ds, newHid, "") Is Nothing Then
                MsgBox("Elementschlüssel ist bereits vorhanden.", MsgBoxStyle.Exclamation, "Element kopieren...")
                result = False
            ElseIf Not m_AppSpace.SecurityProvider.IsHidAssigned(newHid) Then
                MsgBox("Sie haben leider nicht das Recht diesen Elementschlüssel zu erstellen.", MsgBoxStyle.Exclamation, "Element kopieren...")
                result = False
            Else
                Dim cmd As UICommand = m_AppSpace.GetCommand("TORRANOR_Object_New")
                If Not m_AppSpace.SecurityProvider.IsCommandAviable(cmd.Id, newHid.ToString) Then
                    MsgBox("Sie haben leider nicht das Recht diesen Elementschlüssel zu erstellen.", MsgBoxStyle.Exclamation, "Element kopieren...")
                    result = False
                Else
                    result = True
                End If
            End If
        End If
        Return result
    End Function

    Private Function ValidateNewName() As Boolean
        Dim result As Boolean
        If txtNewName.Text.Trim = String.Empty Then
            MsgBox("Der Name darf nicht leer sein.", MsgBoxStyle.Exclamation, "Neuer Name...")
            result = False
        Else
            result = True
        End If

        Return result
    End Function

    Private Function ValidateNummer() As Boolean
        Dim result As Boolean
        ' An empty number is accepted without a lookup; only a non-empty one must be unique among
        ' component numbers.
        If txtNummer.Text <> String.Empty AndAlso Not DBLayerITDoc.IsKomponentennummerUnique(m_ds, Nothing, txtNummer.Text) Then
            MsgBox("Die Nummer ist nicht eindeutig.", MsgBoxStyle.Exclamation, "Nummer...")
            result = False
        Else
            result = True
        End If
        Return result
    End Function
#End Region

#Region "cmd Cancel/OK"
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Try
            ' IsChecked is a nullable Boolean, so an unchecked or indeterminate box skips this
            ' branch.
            If chkMultiCopy.IsChecked Then
                Dim maxAnzahl As String = DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_MULTICOPY_CHECKCOUNT", m_AppSpace.Id)
                ' Confirmation is asked only when both values are numeric and the amount exceeds
                ' the configured limit; for example, with a limit of 10 an amount of 12 asks and
                ' an amount of 5 does not.
                If IsNumeric(maxAnzahl) AndAlso IsNumeric(txtAmount.Text) AndAlso CInt(maxAnzahl) < CInt(txtAmount.Text) Then
                    If MsgBox($"Wollen Sie wirklich {txtAmount.Text} neue Komponenten anlegen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Neue Komponente...") = MsgBoxResult.No Then
                        Return
                    End If
                End If
            End If

            ' Checks run cheapest first: destination, location, key, name and number, then the
            ' store. Nothing is written until all of them pass.
            If Not m_DestinationValid Then
                MsgBox("Das Element kann nicht im Ziel erstellt werden.", MsgBoxStyle.Exclamation, "Element kopieren...")
                Return
            End If

            If standort.RKVID = String.Empty AndAlso chkWithoutStandort.IsChecked = False Then
                MsgBox("Es ist kein Raum ausgewählt, in dem das Gerät erstellt werden soll.", MsgBoxStyle.Exclamation, "Element kopieren...")
                Return
            End If

            If Not ValidateNewHid() Then Return
            If Not ValidateNewName() Then Return
            If Not ValidateNummer() Then Return

            ' Wenn chkLager gesetzt ist, muss ein Lager ausgewählt sein
            If chkLager.IsChecked OrElse chkLager.IsChecked Is Nothing Then
                If cmbLager.SelectedIndex = -1 AndAlso chkLager.IsChecked IsNot Nothing Then
                    MsgBox("Wenn ""Einem Lager zuweisen"" aktiviert ist, muss ein Lager ausgewählt sein.", MsgBoxStyle.Exclamation, "Lager...")
                    Return
                End If
            End If

            'Handle Copy
            If m_CopySource IsNot Nothing Then

                Dim sourceItem As PIDXEntry = DataElements.SelectElement(m_ds, m_CopySource, "")
                Dim sourceType As ObjectType = m_AppSpace.ObjectTypes(sourceItem.TypeId)

                ' The current user's ID is recorded with each store assignment below.
                Dim userID As Integer = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
                ' Holds the key of the last created copy; after a series it is the last generated
                ' key, and it is used for the final copy command.
                Dim copiedHid As String = txtNewHid.Text
                If chkMultiCopy.IsChecked Then
                    If IsNumeric(txtAmount.Text) Then
                        If CInt(txtAmount.Text) > 0 Then
                            For i As Integer = 0 To txtAmount.Text - 1
                                Dim newHID As String = ""
                                ' A key rule that is an SQL expression containing newid fetches a
                                ' fresh key for every copy, and each "-" in it is replaced by the
                                ' chosen delimiter.
                                If sourceType.NewHid <> String.Empty AndAlso sourceType.NewHid.ToUpper.StartsWith("SQL:") AndAlso sourceType.NewHid.ToLower.Contains("newid") Then
                                    newHID = sourceType.GetNewHid(m_ds, "").Replace("-", cmbMultiCopyDelimiter.Text)
                                Else
                                    ' Numbered keys are zero-padded to the width of the amount:
                                    ' with key "PC", delimiter "_" and amount "12" the format is
                                    ' D2, giving "PC_01" to "PC_12".
                                    newHID = txtNewHid.Text & cmbMultiCopyDelimiter.Text & (i + 1).ToString("D" & CInt(txtAmount.Text).ToString.Length)
                                End If
                                DataElements.CopyElement(m_ds, m_AppSpace, m_CopySource, m_CopyDest, newHID, txtNewName.Text, chkCopySubElements.IsChecked, False, False, m_AppSpace.SecurityProvider.UID, False)
                                copiedHid = newHID
                                ' The full HID of the new element joins destination and key with
                                ' "-", matching how ValidateNewHid built it.
                                Dim fullHID As String = m_CopyDest.ToString & "-" & newHID


                                ' RKVID
                                If chkWithoutStandort.IsChecked <> True Then
                                    If standort.RKVID <> String.Empty Then
                                        ' Underscores in the location ID are turned into "-"
                                        ' before it is written.
                                        DBLayerITDoc.QuadrigaElementUpdateRKVID(m_ds, fullHID, standort.RKVID.Replace("_", "-"), m_AppSpace, m_SourceEntry.TypeId)
                                    End If
                                End If

                                ' Nummer
                                If txtNummer.Text <> String.Empty Then
                                    DBLayerITDoc.QuadrigaElementSetNummer(m_ds, fullHID, txtNummer.Text)
                                    ' After each copy the number is moved on for the next one. A
                                    ' numeric value is raised by 1 until it is unique ("1005"
                                    ' becomes "1006"), and any other value is replaced by a
                                    ' freshly generated number.
                                    If IsNumeric(txtNummer.Text) Then
                                        While Not DBLayerITDoc.IsKomponentennummerUnique(m_ds, Nothing, txtNummer.Text)
                                            txtNummer.Text += 1
                                        End While
                                    Else
                                        txtNummer.Text = GetNextNummer(m_SourceEntry.TypeId)
                                    End If
                                End If

                                ' Konfiguration
                                If m_DestinationEntry.HIDTypeId = 3 Then
                                    DBLayerITDoc.QuadrigaElementSetKonfiguration(m_ds, fullHID, m_DestinationEntry.Name)
                                End If

                                ' Lager
                                If chkLager.IsChecked Then
                                    DBLayerITDoc.StoreNewComponent(m_ds, fullHID, cmbLager.SelectedItem("Name"), cmbLager.SelectedItem("ID"), userID, m_AppSpace)
                                End If

                                ' Hauptanwender
                                DBLayerITDoc.QuadrigaElementSetAnwenderPNR(m_ds, fullHID, txtPNR.Text)

                            Next
                        End If
                    End If
                Else
                    ' A single copy uses the typed key unchanged and writes the same follow-up
                    ' data as one pass of the loop above, without moving the number on.
                    DataElements.CopyElement(m_ds, m_AppSpace, m_CopySource, m_CopyDest, txtNewHid.Text, txtNewName.Text, chkCopySubElements.IsChecked, False, False, m_AppSpace.SecurityProvider.UID, False)
                    Dim fullHID As String = m_CopyDest.ToString & "-" & txtNewHid.Text

                    ' RKVID
                    If chkWithoutStandort.IsChecked <> True Then
                        If standort.RKVID <> String.Empty Then
                            DBLayerITDoc.QuadrigaElementUpdateRKVID(m_ds, fullHID, standort.RKVID.Replace("_", "-"), m_AppSpace, m_SourceEntry.TypeId)
                        End If
                    End If

                    ' Nummer
                    If txtNummer.Text <> String.Empty Then
                        DBLayerITDoc.QuadrigaElementSetNummer(m_ds, fullHID, txtNummer.Text)
                    End If

                    ' Konfiguration
                    If m_DestinationEntry.HIDTypeId = 3 Then
                        DBLayerITDoc.QuadrigaElementSetKonfiguration(m_ds, fullHID, m_DestinationEntry.Name)
                    End If

                    ' Lager
                    If chkLager.IsChecked Then
                        DBLayerITDoc.StoreNewComponent(m_ds, fullHID, cmbLager.SelectedItem("Name"), cmbLager.SelectedItem("ID"), userID, m_AppSpace)
                    End If

                    ' Hauptanwender
                    DBLayerITDoc.QuadrigaElementSetAnwenderPNR(m_ds, fullHID, txtPNR.Text)

                End If

                ' Elementverwaltungsereigniss
                Dim ep As New CopyEntryCommandParameter(m_CopySource, If(m_CopyDest Is Nothing, New HID(copiedHid), New HID(m_CopyDest.ToString & "-" & copiedHid)))
                m_AppSpace.GetCommand("TORRANOR_Object_Copy").Execute(ep)

                ' SelectInTree ist NICHT zulässig (Dieses Command muss nicht ausgeführt werden. Wird über das neue Element gemacht.)

                Me.Close()

            End If

        Catch ex As Exception
            ' Any exception in the copy sequence is shown with its full text. Copies made before
            ' the failure stay in place and the window stays open.
            MsgBox("Fehler beim versuch das Element zu kopieren." & vbNewLine & ex.ToString, MsgBoxStyle.Critical, "Kopieren...")
        End Try
    End Sub
#End Region

#Region "Hauptanwender"
    ''' <summary>
    ''' The prefix comes from the ITDOC_NUMMER_PREFIX setting. On error the failure is logged and ""
    ''' is returned, which leaves the number field empty.
    ''' </summary>
    Private Function GetNextNummer(typeUid As Guid) As String
        Dim result As String = ""
        Try
            result = DBLayerITDoc.GetNextKomponentNumber(m_ds, typeUid, DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_NUMMER_PREFIX", m_AppSpace.Id))
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(FCopyElement), ex.ToString, ex)
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Fills the location from the main user's room only when no location is set yet, so a location
    ''' chosen by hand is never overwritten. Trailing ";" are stripped from the personnel number
    ''' first.
    ''' </summary>
    Private Sub txtPNR_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        If txtPNR.Text <> String.Empty Then
            Dim RKVID = ISH.BLL.FMBelegungLayer.GetUserBelegungRaum(m_ds, txtPNR.Text.TrimEnd(";"c))
            If RKVID IsNot Nothing Then
                If standort.RKVID = String.Empty Then
                    standort.RKVID = RKVID
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same lookup as typing a main user, and shows a hint when no main user is entered.
    ''' </summary>
    Private Sub cmdStandortFromHautpanwender_Click(sender As Object, e As RoutedEventArgs) Handles cmdStandortFromHautpanwender.Click
        If txtPNR.Text <> String.Empty Then
            Dim RKVID = ISH.BLL.FMBelegungLayer.GetUserBelegungRaum(m_ds, txtPNR.Text.TrimEnd(";"c))
            If RKVID IsNot Nothing Then
                If standort.RKVID = String.Empty Then
                    standort.RKVID = RKVID
                End If
            End If
        Else
            ISH.LogHandler.ShowInfo(GetType(FCopyElement), "Bitte wählen Sie zuerst einen Hauptanwender aus.", Title)
        End If
    End Sub

#End Region

#Region "Lager"

    Private Sub standort_StandortChanged(RKVID As String, oldRkvId As String) Handles standort.StandortChanged
    End Sub

    ''' <summary>
    ''' Any change of RKVID, whatever its casing, reloads the store list for the new location.
    ''' </summary>
    Private Sub standort_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles standort.PropertyChanged
        If e.PropertyName.ToLower = "rkvid" Then
            LoadLager()
        End If
    End Sub

    Private Sub FCopyElement_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LoadLager()
    End Sub

    ''' <summary>
    ''' When the location is itself a store, the box is checked and the list is limited to stores
    ''' with that RKV_ID, with the first one preselected. Otherwise the box is cleared and only
    ''' stores without an RKV_ID are listed, with nothing selected.
    ''' </summary>
    Private Sub LoadLager()
        Dim vLager As System.Data.DataView = Nothing
        ' Falls back to "" when the location control or its RKVID is Nothing.
        Dim rkvid As String = If(standort?.RKVID Is Nothing, String.Empty, standort?.RKVID)
        If DBLayerITDoc.IsLager(m_ds, rkvid) Then
            chkLager.IsChecked = True
            ' Single quotes are doubled so that the location ID stays a valid string literal in
            ' the DataView filter.
            vLager = New System.Data.DataView(m_LagerTable, "RKV_ID = '" & rkvid.Replace("'", "''") & "'", "", System.Data.DataViewRowState.CurrentRows)
            cmbLager.ItemsSource = vLager
            cmbLager.SelectedIndex = 0
        Else
            chkLager.IsChecked = False
            vLager = New System.Data.DataView(m_LagerTable, "ISNULL(RKV_ID,'') = ''", "", System.Data.DataViewRowState.CurrentRows)
            cmbLager.ItemsSource = vLager
        End If
    End Sub
#End Region

#Region "Nummer NULL"
    ''' <summary>
    ''' Clearing the number makes ValidateNummer and the copy steps skip it; the old text is kept so
    ''' that unchecking restores it.
    ''' </summary>
    Private Sub ChkNummerNULL_Checked(sender As Object, e As RoutedEventArgs)
        m_NummerText = txtNummer.Text
        txtNummer.Text = String.Empty
        txtNummer.IsEnabled = False
    End Sub

    Private Sub ChkNummerNULL_Unchecked(sender As Object, e As RoutedEventArgs)
        txtNummer.Text = m_NummerText
        txtNummer.IsEnabled = True
    End Sub
#End Region

#Region "Copy Parent"
    ''' <summary>
    ''' Unsubscribing here stops selections made after the dialog closes from reaching this
    ''' instance.
    ''' </summary>
    Private Sub FCopyElement_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        m_Eventaggregator.GetEvent(Of TORRANOR.Framework.Core.Events.CommandExecutedEvent).Unsubscribe(m_EventToken)
    End Sub
#End Region

End Class
