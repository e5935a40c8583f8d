' Backs the view for retiring a device. A view or edit command supplies the element's GUID, which
' sets m_SelectedElement. QueryAusdat then turns the row's GE_AUSDAT column into display text. The
' deactivate command is gated by OnCanDeactivateGeraet and reads that same selected element. When
' run, it confirms with the user, asks for a date, aborts the internal device check through the
' WI_Request_Abort_MT command and saves the retirement. It then reloads a matching object tree and
' refreshes the text and the command state.
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core.UI
Imports ISH
Imports ISH.BLL

Public Class GeraetAusscheidenViewModel
    Inherits ViewModelBase

    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' RaiseCanExecuteChanged is called after each selection and after a retirement, so the
        ' availability check runs against the current element.
        RegisterCommand(Of Object)("DeactivateGeraetCommand", AddressOf OnDeactivateGeraet, AddressOf OnCanDeactivateGeraet)
    End Sub

    Public Property Definition_UID As String = ""

    Private m_Text As String = ""
    Public Property Text As String
        Get
            Return m_Text
        End Get
        Set(ByVal value As String)
            m_Text = value
            OnPropertyChanged("Text")
        End Set
    End Property

    ''' <summary>
    ''' Behandlung eine Command
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        Try
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    ' The parameter is cast directly, so a parameter of another type throws here;
                    ' the catch below logs it.
                    Dim gd_View As String = DirectCast(e.Param, SingleEntryCommandParameter).GUID
                    '' Das Element aus DataBase auswählen
                    Me.m_SelectedElement = DataElements.SelectElement(m_ds, gd_View, "")
                    ' The text is refreshed before the command state so both reflect the newly
                    ' selected element.
                    Me.QueryAusdat()
                    Me.RaiseCanExecuteChanged()
                    Exit Select
            End Select
        Catch ex As Exception
            LogHandler.LogError(GetType(GeraetAusscheidenViewModel), ex.Message, ex)
        End Try
    End Sub

    Private Sub QueryAusdat()
        Try
            ' The text is cleared first, so a missing GE_AUSDAT column or an unparsable value
            ' leaves it empty instead of showing the previous element's date.
            Me.Text = ""
            Dim row As DataRow = DataElements.SelectFullElement(Me.m_ds, Me.m_SelectedElement)
            If row.Table.Columns.Contains("GE_AUSDAT") Then
                Dim dt As Date? = Date.MinValue
                If Not IsDBNull(row("GE_AUSDAT")) Then
                    ' If the value does not parse, it is right-padded with zeros and cut to 14
                    ' characters before FromX14Date; for example, an 8-character value gets 6
                    ' zeros appended.
                    If Not Date.TryParse(row("GE_AUSDAT").ToString(), dt) Then
                        '' Wenn das spezifische Format nicht gepasst hat, versuchen wir, es mit der universell ersten Methoden zu interpretieren
                        dt = FMCommon.FromX14Date(Left(String.Concat(row("GE_AUSDAT").ToString(), "00000000000000"), 14))
                    End If
                    If dt.HasValue Then
                        Me.Text = FMCommon.ToReadableDate(dt.Value)
                    End If
                Else
                    ' A DBNull retirement date means the device has not been retired yet.
                    Me.Text = "Das Gerät ist noch aktiv."
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(GeraetAusscheidenViewModel), ex.Message, ex)
        End Try
    End Sub

    Private Sub OnDeactivateGeraet(ByVal param As Object)
        '' nachfrage
        If MsgBoxResult.Yes <> MsgBox("Möchten Sie dieses Gerät wirklich ausscheiden?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Gerät ausscheiden...") Then
            Exit Sub
        End If
        Dim dlg As FDialog = FDialog.CreateDialog(Of Ausscheidedatum)("Gerät ausscheiden...", m_Container)
        ' A view model is resolved from the container and assigned to the dialog's part, then read
        ' back so its chosen date is available after the dialog closes.
        CType(dlg.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of AusscheideDatumViewModel)()
        dlg.SizeToContent = SizeToContent.WidthAndHeight
        Dim vm As AusscheideDatumViewModel = CType(DirectCast(dlg.UIPart, IUIPart).ViewModel, AusscheideDatumViewModel)
        ' The proposed retirement date defaults to the current date and time.
        vm.DateNextLast = Now
        ' Nothing is changed unless the dialog returns true; a null result counts as cancelled.
        ' The running check is aborted before the retirement is stored.
        If CType(dlg, Window).ShowDialog().GetValueOrDefault(False) Then
            '' Geräte- und Messmittelprüfung abbrechen
            m_AppSpace.GetCommand("WI_Request_Abort_MT").Execute(New MTCommandParameter(0, Me.m_SelectedElement, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, Nothing, Nothing, Nothing, Nothing, False))
            '' Gerät ausscheiden information speichern
            TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerIGP.GeraetAusscheiden(Me.m_ds, Me.m_AppSpace.InfrastructureContainer, Me.m_SelectedElement.HID.ToString, vm.DateNextLast, Me.m_AppSpace.SecurityProvider.UID)

            '' refresh trees
            Dim refDataElement = From ObjectTree As ObjectTree In ObjectTree.Instances(m_AppSpace).Values _
            Where Not ObjectTree.ViewModel.SelectedNode Is Nothing AndAlso ObjectTree.ViewModel.SelectedNode.PIDXElement Is Me.m_SelectedElement _
            Select ObjectTree

            Dim reloadTree As List(Of ObjectTree) = refDataElement.ToList
            ' Only the first tree whose selected node is this element is reloaded.
            If reloadTree.Count > 0 Then
                reloadTree.Item(0).ViewModel.CommandReloadElements.Execute(Nothing)
            End If
            '' data update anzeigen
            QueryAusdat()
            ' After retiring, GE_AUSDAT is set, so the availability check re-evaluates for the new
            ' state.
            RaiseCanExecuteChanged()
        End If
    End Sub
    ''' <summary>
    ''' The command is enabled only for an unchanged row whose retirement date is empty and whose
    ''' GE_BETRIEB_JA flag is true.
    ''' </summary>
    Private Function OnCanDeactivateGeraet(param As Object)
        Try
            Dim row As DataRow = DataElements.SelectFullElement(Me.m_ds, Me.m_SelectedElement)
            If row.Table.Columns.Contains("GE_AUSDAT") Then
                '' nur Aktive Geräte sind ausscheidbar
                If row IsNot Nothing AndAlso row("STATE") = PIDXEntryState.None AndAlso row("GE_AUSDAT").ToString = String.Empty AndAlso CBool(row("GE_BETRIEB_JA")) AndAlso Me.m_SelectedElement IsNot Nothing Then
                    ' The return value of CanExecute is not used; the outcome is read from the
                    ' command's LastError instead.
                    Me.m_AppSpace.GetCommand("WI_Request_Abort_MT").CanExecute(New MTCommandParameter(0, Me.m_SelectedElement, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, Nothing, Nothing, Nothing, Nothing, False))
                    Return (Me.m_AppSpace.GetCommand("WI_Request_Abort_MT").LastError = String.Empty)
                End If
            End If
            Return False
        Catch ex As Exception
            ' Any exception during the check simply disables the command.
            Return False
        End Try
    End Function
End Class
