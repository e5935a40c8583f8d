' Code-behind of a WPF user control that edits an IT component record bound as a
' DataRowViewWrapper. When the data context changes, it moves its PropertyChanged subscription to
' the new wrapper and decides which serial-number boxes are editable. The two warehouse buttons
' store the component in a warehouse or remove that assignment through DBLayerITDoc, then reload
' the app space's object trees. A change of Anwender_PNR can fill Abteilung, offer to move the
' location to the user's room and offer to drop the warehouse assignment. Every database call
' takes its data source and app space from the enclosing ObjectEditingPanel that GetOEP finds.
Imports System.Data
Imports System.Windows.Controls
Imports ISH.Common
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports TORRANOR.Framework.Core


Public Class ucITMaske


    ''' <summary>
    ''' Set by btnLager_Click to the view of SelectLager's result, and replaced on each click.
    ''' </summary>
    Public Property Lager() As DataView


    ''' <summary>
    ''' The wrapper this control is currently subscribed to; it is kept so the handler can be
    ''' detached on the next change, and it is Nothing while the context is not a
    ''' DataRowViewWrapper.
    ''' </summary>
    Private m_Context As DataRowViewWrapper

    Private Sub ucITMaske_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged


        ' Detaching first keeps a previous record from still firing OnDataContexPropertyChanged
        ' after the context has moved on.
        If m_Context IsNot Nothing Then 'vorherige Datasource entfernen

            RemoveHandler m_Context.PropertyChanged, AddressOf OnDataContexPropertyChanged
            m_Context = Nothing


        End If

        ' Any other context type leaves m_Context at Nothing, so the button and property handlers
        ' skip their work.
        If TypeOf e.NewValue Is DataRowViewWrapper Then


            ' Both boxes start editable and are then narrowed by the checks below.
            txtSERIALNR.IsReadOnly = False
            txtSERIALNR2.IsReadOnly = False


            Dim dra As DataRowViewWrapper = e.NewValue
            m_Context = dra

            If dra IsNot Nothing AndAlso dra.Row.Row.Table.Columns.Contains("SERIALNR2") Then

                ' SERIALNR2 can be typed only while it is empty: "" leaves the box editable, "ABC"
                ' makes it read-only.
                txtSERIALNR2.IsReadOnly = Not dra("SERIALNR2").ToString = String.Empty

            Else
                ' Without a SERIALNR2 column there is nothing to write to, so the box stays
                ' locked.
                txtSERIALNR2.IsReadOnly = True

            End If

            ' Template regions lock both serial boxes whatever the earlier checks decided.
            If m_Context.IsTemplateRegion Then


                txtSERIALNR.IsReadOnly = True
                txtSERIALNR2.IsReadOnly = True

            End If

            AddHandler m_Context.PropertyChanged, AddressOf OnDataContexPropertyChanged


        End If
 
    End Sub

    ''' <summary>
    ''' Runs only with an enclosing panel, its view model, a bound record and a non-empty ORIG_HID.
    ''' </summary>
    Private Sub btnLager_Click(sender As Object, e As Windows.RoutedEventArgs)

        Dim oep = GetOEP()

        If oep IsNot Nothing Then


            Dim oepViewModel = CType(oep.DataContext, ObjectEditingPanelViewModel)


            If oepViewModel IsNot Nothing AndAlso
               m_Context IsNot Nothing AndAlso
               m_Context("ORIG_HID").ToString() <> String.Empty Then

                Try
                    Dim RowLager As DataRowView = Nothing

                    Lager = ModuleLayers.ITDoc.DBLayerITDoc.SelectLager(oepViewModel.DataSource).DefaultView

                    ' Exactly one warehouse is taken without asking; any other count opens the
                    ' selection dialog.
                    If Lager.Count = 1 Then

                        RowLager = Lager(0)

                    Else

                        Dim dialog As FDialog = FDialog.CreateDialog(Of LagerSelector)("Lager auswählen",
                               oepViewModel.AppSpace.UnityContainer)
                        dialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
                        dialog.SizeToContent = Windows.SizeToContent.WidthAndHeight

                        Dim LiegSchlüssel = ModuleLayers.ITDoc.DBLayerITDoc.GetRKV_IDbyHID(oepViewModel.DataSource, m_Context("ORIG_HID").ToString, oepViewModel.AppSpace)

                        ' SetLiegID receives the first six characters; "ABCDEF12" gives "ABCDEF",
                        ' and shorter keys skip the call.
                        If LiegSchlüssel <> String.Empty AndAlso LiegSchlüssel.Length >= 6 Then

                            CType(dialog.UIPart, LagerSelector).SetLiegID(LiegSchlüssel.Substring(0, 6))

                        End If
                        ' The dialog is modal, owned by the process main window. On cancel
                        ' RowLager stays Nothing, so nothing is stored.
                        dialog.ShowDialog(Process.GetCurrentProcess.MainWindowHandle)

                        If dialog.UIPart.DialogResult Then

                            RowLager = CType(dialog.UIPart, LagerSelector).SelectedLager


                        End If
                    End If

                    If RowLager IsNot Nothing Then


                        ' Storage is keyed by the record's UID, using the chosen row's RKV_ID and
                        ' ID and the current user's ID.
                        ModuleLayers.ITDoc.DBLayerITDoc.StoreComponentByUID(oepViewModel.DataSource,
                                                                      m_Context("UID"),
                                                                        oepViewModel.AppSpace,
                                                                             RowLager("RKV_ID").ToString,
                                                                               RowLager("ID"),
                                                                                GarlaRen.DRARALIOSecurityProvider.CurrentUser.ID)

                        ' Trees whose key contains "standard" in any letter case are not reloaded;
                        ' all others reload so they show the new placement.
                        For Each key As String In UI.ObjectTree.Instances.Item(oepViewModel.AppSpace).Keys

                            If Not key.ToLower.Contains("standard") Then

                                UI.ObjectTree.Instances(oepViewModel.AppSpace).Item(key).ViewModel.LoadTreeData()

                            End If

                        Next

                        MsgBox("Die Komponente wurden erfolgreich ins Lager verschoben.", MsgBoxStyle.Information, "Ins Lager verschieben...")

                    End If

                Catch ex As Exception
                    ' Failures are only logged, and the user sees no message.
                    ISH.LogHandler.LogError(GetType(ChangeComponentViewModel), ex.Message, ex)
                End Try

            End If

        End If
    End Sub


    Private Sub btnDeleteLager_Click(sender As Object, e As Windows.RoutedEventArgs)


        ' Only a Yes answer runs the removal.
        If MsgBox("Wollen Sie die Lagerzuweisung wirklich entfernen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Lager entfernen...") = MsgBoxResult.Yes Then

            DeleteLagerZuweisung()

        End If

    End Sub


    ''' <summary>
    ''' Shared by the delete button and the Anwender_PNR handling. It does nothing unless ORIG_HID
    ''' and LagerID are both non-empty. It has no Try block, so exceptions reach the caller, and the
    ''' tree reload matches btnLager_Click.
    ''' </summary>
    Private Sub DeleteLagerZuweisung()

        Dim oep = GetOEP()

        If oep IsNot Nothing Then

            Dim oepViewModel = CType(oep.DataContext, ObjectEditingPanelViewModel)

            If oepViewModel IsNot Nothing AndAlso
               m_Context IsNot Nothing AndAlso
               m_Context("ORIG_HID").ToString() <> String.Empty AndAlso
                m_Context("LagerID").ToString <> String.Empty Then

                ModuleLayers.ITDoc.DBLayerITDoc.UnStoreByHID(oepViewModel.DataSource,
                                                                  m_Context("ORIG_HID").ToString,
                                                                        oepViewModel.AppSpace)

                For Each key As String In UI.ObjectTree.Instances.Item(oepViewModel.AppSpace).Keys

                    If Not key.ToLower.Contains("standard") Then


                        UI.ObjectTree.Instances(oepViewModel.AppSpace).Item(key).ViewModel.LoadTreeData()

                    End If

                Next

                MsgBox("Die Komponente wurden erfolgreich aus dem Lager entfernt.", MsgBoxStyle.Information, "Ins Lager verschieben...")


            End If

        End If
    End Sub
    ''' <summary>
    ''' Runs for every property change of m_Context, but only Anwender_PNR, matched without regard
    ''' to case, triggers work. Any exception is shown to the user through ShowError.
    ''' </summary>
    Private Sub OnDataContexPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

        Try

            Dim oep = GetOEP()

            If e.PropertyName IsNot Nothing AndAlso
                oep IsNot Nothing Then

                Dim oepViewModel = CType(oep.DataContext, ObjectEditingPanelViewModel)

                Select Case e.PropertyName.ToLower

                    Case "Anwender_PNR".ToLower

                        Dim newValue As Object = m_Context.Item(e.PropertyName)

                        ' Semicolons are stripped, so "1234;" becomes "1234"; a result that is
                        ' empty skips all lookups.
                        newValue = newValue.ToString.Replace(";", "")


                        If newValue <> String.Empty Then
                            Dim DatenausMandantFüllen = DataSettings.SelectSetting(oepViewModel.DataSource, "ITDOC", "ITDOC_USE_MANDANT_FOR_ABTEILUNG", oepViewModel.AppSpace.Id)

                            ' Abteilung is filled from the client name only when the setting is
                            ' "true" and Abteilung is still empty, so an existing value is never
                            ' overwritten.
                            If DatenausMandantFüllen?.ToLower = "true" AndAlso m_Context("Abteilung").ToString = String.Empty Then

                                Dim mandantName As String = ISH.BLL.FMPerson.GetMandantName(oepViewModel.DataSource, newValue)
                                If mandantName <> String.Empty Then


                                    m_Context("Abteilung") = mandantName
                                End If
                            End If


                            Dim DatenausAnwenderFüllen = DataSettings.SelectSetting(oepViewModel.DataSource, "ITDOC", "ITDOC_SET_ROOM_FROM_ANWENDER", oepViewModel.AppSpace.Id)

                            ' An empty setting counts as "true", so room syncing is on unless it
                            ' is configured otherwise.
                            If DatenausAnwenderFüllen = String.Empty Then
                                DatenausAnwenderFüllen = "true"
                            End If

                            If DatenausAnwenderFüllen?.ToLower = "true" Then

                                'Standort zuweisen
                                Dim Raum = ISH.BLL.FMBelegungLayer.GetUserBelegungRaum(oepViewModel.DataSource, newValue)


                                'Attach StandortSelector
                                Dim CurrentStandortSelector = CType(contStandortSelector.Content, UI.ITDocStandortSelector)

                                ' The prompt appears only when a room was found and it differs
                                ' from the RKVID that is currently selected.
                                If Raum <> String.Empty AndAlso CurrentStandortSelector.InternalStandortSelector.RKVID <> Raum Then

                                    If MsgBox("Der Hauptanwender befindet sich an einem anderen Standort als aktuell gewählt." & vbNewLine &
                                              "Wollen Sie den Standort aktualisieren?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                                        ' ShowInfoOnSave is switched off around the programmatic
                                        ' location change and restored afterwards. LagerID and
                                        ' LagerName are cleared because a new location drops the
                                        ' warehouse link.
                                        oep.ShowInfoOnSave = False
                                        CurrentStandortSelector.InternalStandortSelector.SetStandort(Raum)

                                        m_Context.Item("LagerID") = DBNull.Value
                                        m_Context.Item("LagerName") = DBNull.Value

                                        oep.ShowInfoOnSave = True

                                    End If


                                End If

                                ' This is read after the possible clearing above, so when the user
                                ' accepted the location change, LagerID is DBNull and the second
                                ' prompt is skipped.
                                Dim LagerId = m_Context.Item("LagerID")

                                If Not IsDBNull(LagerId) AndAlso LagerId.ToString <> String.Empty Then

                                    If MsgBox("Die Komponente ist einem Lager zugewiesen. Wollen Sie die Zuweisung zu diesem Lager entfernen?",
                                              MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                                        oep.ShowInfoOnSave = False
                                        DeleteLagerZuweisung()

                                        oep.ShowInfoOnSave = True

                                    End If

                                End If


                            End If

                        End If


                    ' An empty property name is matched and ignored.
                    Case "" 'z.Bsp. Person 2 Auswahl Leeren


                End Select
            End If

        Catch ex As Exception

            ISH.LogHandler.ShowError(GetType(ucITMaske), "Fehler beim verarbeiten einer Datenänderung der IT-Komponente." & vbNewLine & ex.Message, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Walks the visual parents upward from this control and returns the first ObjectEditingPanel,
    ''' or Nothing when there is none, for example while the control is detached.
    ''' </summary>
    Private Function GetOEP() As UI.ObjectEditingPanel

        Dim o As System.Windows.DependencyObject = Me

        'get OEP
        While o IsNot Nothing

            If TypeOf o Is UI.ObjectEditingPanel Then

                Return CType(o, UI.ObjectEditingPanel)

            End If

            o = System.Windows.Media.VisualTreeHelper.GetParent(o)

        End While


        Return Nothing

    End Function


End Class
