' Code-behind for an inventory mask control that follows its DataContext while it is a
' DataRowViewWrapper, subscribing to that wrapper's PropertyChanged and recomputing two dependency
' properties that decide whether template values can be edited. Two buttons let the user assign
' the record to a Lager picked in a LagerSelector dialog, or remove that assignment. Both actions
' write through DBLayerITDoc and then reload every ObjectTree of the app space whose key does not
' contain "standard". When the main user's personnel number changes, the control offers to move
' the location selector to that user's room and to drop a Lager assignment. Each action first
' looks up the enclosing ObjectEditingPanel and does nothing if there is none.
Imports System.ComponentModel
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports TORRANOR.Framework.Core.UI
Imports TORRANOR.Module.FM
Imports ISH.BLL
Imports ISH.LogHandler
Imports GarlaRen
Imports GarlaRen.DRARALIOSecurityProvider

Public Class ucInventarMaske

#Region "Public Properties"
    ''' <summary>
    ''' Replaced with a fresh view from DBLayerITDoc.SelectLager on every click of the Lager button.
    ''' </summary>
    Public Property Lager As DataView

    ''' <summary>
    ''' The defaults (read-only True, enabled False) lock template values until a context is
    ''' evaluated, and UpdateIsTemplateValueReadOnly always sets the two to opposite values.
    ''' </summary>
    Public Shared ReadOnly IsTemplateValueReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsTemplateValueReadOnly", GetType(Boolean), GetType(ucInventarMaske), New PropertyMetadata(True))
    Public Shared ReadOnly IsTemplateValueEnabledProperty As DependencyProperty = DependencyProperty.Register("IsTemplateValueEnabled", GetType(Boolean), GetType(ucInventarMaske), New PropertyMetadata(False))

    Public Property IsTemplateValueReadOnly As Boolean
        Get
            Return GetValue(IsTemplateValueReadOnlyProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsTemplateValueReadOnlyProperty, value)
        End Set
    End Property

    Public Property IsTemplateValueEnabled As Boolean
        Get
            Return GetValue(IsTemplateValueEnabledProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsTemplateValueEnabledProperty, value)
        End Set
    End Property
#End Region

#Region "Private Properties"
    ''' <summary>
    ''' The wrapper this control is subscribed to, or Nothing when DataContext is anything else;
    ''' every handler checks it before indexing columns.
    ''' </summary>
    Dim m_Context As DataRowViewWrapper
#End Region

#Region "Private Methods"
    Private Sub ucInventarMaske_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Unsubscribing the previous wrapper first stops a replaced record from still firing
        ' OnDataContexPropertyChanged on this control.
        If m_Context IsNot Nothing Then RemoveHandler m_Context.PropertyChanged, AddressOf OnDataContexPropertyChanged
        If TypeOf e.NewValue Is DataRowViewWrapper Then
            m_Context = e.NewValue
            AddHandler m_Context.PropertyChanged, AddressOf OnDataContexPropertyChanged
            UpdateIsTemplateValueReadOnly()
        Else
            m_Context = Nothing
            UpdateIsTemplateValueReadOnly()
        End If
    End Sub

    ''' <summary>
    ''' Without a region manager or a context, template values are locked. Example: in a
    ''' non-template region, a user without INV_AllowChangesToTemplateValues gets Enabled False and
    ''' ReadOnly True. In a template region, Enabled is True regardless of permission.
    ''' </summary>
    Private Sub UpdateIsTemplateValueReadOnly()
        Dim regionManager As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
        If regionManager IsNot Nothing AndAlso m_Context IsNot Nothing Then
            Dim hasAuth As Boolean = regionManager.AppSpace.SecurityProvider.IsCommandAviable(Commands.INV_AllowChangesToTemplateValues)
            Dim isTemplateRegion As Boolean = m_Context.IsTemplateRegion

            ' Equivalent to isTemplateRegion Or hasAuth.
            IsTemplateValueEnabled = If(isTemplateRegion, True, hasAuth)

            IsTemplateValueReadOnly = Not IsTemplateValueEnabled
        Else
            IsTemplateValueReadOnly = True
            IsTemplateValueEnabled = False
        End If
    End Sub
#End Region

#Region "Control Events"
    Private Sub btnLager_Click(sender As Object, e As RoutedEventArgs)
        Dim oep As ObjectEditingPanel = GetOEP()
        If oep Is Nothing Then Exit Sub

        Dim oepVM As ObjectEditingPanelViewModel = oep.DataContext
        ' A record without a UID cannot be stored, because StoreByUID needs it parsed as a Guid.
        If oepVM Is Nothing OrElse m_Context Is Nothing OrElse m_Context("UID").ToString = String.Empty Then Exit Sub

        Try
            Dim selectedLager As DataRowView = Nothing
            Lager = DBLayerITDoc.SelectLager(oepVM.DataSource).DefaultView
            Dim dialog As FDialog = FDialog.CreateDialog(Of LagerSelector)("Lager auswählen", oepVM.AppSpace.UnityContainer)
            dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
            dialog.SizeToContent = SizeToContent.WidthAndHeight

            ' The location ID found for the record's HID preselects the dialog by its first six
            ' characters; an ID shorter than six characters, for example four, is not passed on.
            Dim liegID As String = DBLayerITDoc.GetRKV_IDbyHID(oepVM.DataSource, m_Context("HID").ToString, oepVM.AppSpace)

            If liegID <> String.Empty AndAlso liegID.Length >= 6 Then
                CType(dialog.UIPart, LagerSelector).SetLiegID(liegID.Substring(0, 6))
            End If

            dialog.ShowDialog(Process.GetCurrentProcess.MainWindowHandle)

            ' The selection is taken only when the dialog reports True, so cancelling leaves
            ' selectedLager Nothing and nothing is stored.
            If dialog.UIPart.DialogResult Then
                selectedLager = CType(dialog.UIPart, LagerSelector).SelectedLager
            End If

            If selectedLager IsNot Nothing Then
                ' Stores the selected row's RKV_ID and ID against this record's UID, together with
                ' the current user's ID.
                DBLayerITDoc.StoreByUID(oepVM.DataSource, New Guid(m_Context("UID").ToString), oepVM.AppSpace, selectedLager("RKV_ID").ToString, selectedLager("ID"), CurrentUser.ID)

                For Each k As String In ObjectTree.Instances(oepVM.AppSpace).Keys
                    ' The key comparison is case-insensitive, so keys such as "Standard" or
                    ' "STANDARD_x" are skipped as well.
                    If Not k.ToLower.Contains("standard") Then
                        ObjectTree.Instances(oepVM.AppSpace).Item(k).ViewModel.LoadTreeData()
                    End If
                Next
                MsgBox("Die Komponente wurden erfolgreich ins Lager verschoben.", MsgBoxStyle.Information, "Ins Lager verschieben...")

            End If
        Catch ex As Exception
            ' Failures are only logged, not shown to the user, and they are logged under the
            ' ChangeComponentViewModel type.
            LogError(GetType(ChangeComponentViewModel), ex.Message, ex)
        End Try
    End Sub

    Private Sub btnDeleteLager_Click(sender As Object, e As RoutedEventArgs)
        If MsgBox("Wollen Sie die Lagerzuweisung wirklich entfernen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Lager entfernen...") <> MsgBoxResult.Yes Then Return
        DeleteLagerZuweisung()
    End Sub

    Private Sub DeleteLagerZuweisung()
        Dim oep As ObjectEditingPanel = GetOEP()
        If oep Is Nothing Then Exit Sub

        Dim oepVM As ObjectEditingPanelViewModel = oep.DataContext
        ' Unlike storing, removal also requires a non-empty LagerID, and it is then carried out by
        ' HID rather than UID.
        If oepVM Is Nothing OrElse m_Context Is Nothing OrElse m_Context("UID").ToString = String.Empty OrElse m_Context("LagerID").ToString = String.Empty Then Exit Sub

        DBLayerITDoc.UnStoreByHID(oepVM.DataSource, m_Context("HID").ToString, oepVM.AppSpace)

        For Each k As String In ObjectTree.Instances(oepVM.AppSpace).Keys
            If Not k.ToLower.Contains("standard") Then
                ObjectTree.Instances(oepVM.AppSpace).Item(k).ViewModel.LoadTreeData()
            End If
        Next
        MsgBox("Das Inventar wurden erfolgreich aus dem Lager entfernt.", MsgBoxStyle.Information, "Ins Lager verschieben...")
    End Sub

    ''' <summary>
    ''' Only a change of Anwender_PNR is acted on, matched case-insensitively; every other property
    ''' name falls through.
    ''' </summary>
    Private Sub OnDataContexPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            Dim oep As ObjectEditingPanel = GetOEP()
            If e.PropertyName IsNot Nothing AndAlso oep IsNot Nothing Then
                Dim oepVM As ObjectEditingPanelViewModel = oep.DataContext
                Select Case e.PropertyName.ToLower
                    Case "Anwender_PNR".ToLower
                        Dim personNr As Object = m_Context(e.PropertyName)
                        ' Semicolons are stripped, so "4711;" becomes "4711"; a DBNull value
                        ' becomes an empty string and skips both prompts.
                        personNr = personNr.ToString.Replace(";", "")
                        If personNr <> String.Empty Then
                            Dim standortID As String = FMBelegungLayer.GetUserBelegungRaum(oepVM.DataSource, personNr)
                            Dim standortSelector = CType(contStandortSelector.Content, ITDocStandortSelector)
                            ' The user is asked only when a room was found for the person and it
                            ' differs from the selector's current RKVID.
                            If standortID <> String.Empty AndAlso standortSelector.InternalStandortSelector.RKVID <> standortID AndAlso MsgBox("Der Hauptanwender befindet sich an einem anderen Standort als aktuell gewählt." & vbCrLf & "Wollen Sie den Standort aktualisieren?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                ' ShowInfoOnSave is switched off around the programmatic change
                                ' and switched back on afterwards.
                                oep.ShowInfoOnSave = False
                                standortSelector.InternalStandortSelector.SetStandort(standortID)
                                oep.ShowInfoOnSave = True
                            End If

                            Dim oldLagerID As Object = m_Context("LagerID")
                            ' DBNull is checked before the string comparison so that an unassigned
                            ' record does not prompt.
                            If Not IsDBNull(oldLagerID) AndAlso oldLagerID.ToString <> String.Empty AndAlso MsgBox("Das Inventar ist einem Lager zugewiesen. Wollen Sie die Zuweisung zu diesem Lager entfernen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                oep.ShowInfoOnSave = False
                                ' Calls the removal directly, bypassing the confirmation that
                                ' btnDeleteLager_Click asks, because the question was already
                                ' asked just above.
                                DeleteLagerZuweisung()
                                oep.ShowInfoOnSave = True
                            End If
                        End If
                    Case ""

                End Select
            End If
        Catch ex As Exception
            ' Unlike the button handlers, errors here are shown to the user.
            ShowError(GetType(ucInventarMaske), "Fehler beim verarbeiten einer Datenänderung des Inventars." & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks up VisualTreeHelper.GetParent from this control and returns the first
    ''' ObjectEditingPanel found, or Nothing when the control is not inside one.
    ''' </summary>
    Private Function GetOEP() As ObjectEditingPanel
        Dim elem As DependencyObject
        Dim oep As ObjectEditingPanel = Nothing
        elem = Me
        While elem IsNot Nothing
            If (TypeOf elem Is ObjectEditingPanel) Then
                oep = elem
                Exit While
            End If
            elem = VisualTreeHelper.GetParent(elem)
        End While

        Return oep
    End Function
#End Region

End Class
