' Keeps an order list tab in step with the element the user picks. Command notifications set the
' selected element. That element's HID, or a fresh random GUID when nothing is selected, becomes
' the AssignID of the attached AuftraegeViewModel, which then reloads its orders. Each ListChanged
' from that view model recomputes the tab header on a background task and then raises
' TabItemHeaderBindingValueChanged. Nothing reloads until AuftragVM is assigned. AuftragMainVM is
' dereferenced only while order filters are active. GetDocPath, GetStandort and GetAnlage derive
' strings from the same selected element.
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports GarlaRen
Imports ISH.BLL
Imports System.ComponentModel
Imports ISH.PlugInLib
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices


Public Class ATListTabViewModel
    Inherits ViewModelBase


    ''' <summary>
    ''' Raised only after Header has been replaced with the freshly computed text, so a listener can
    ''' rebind the tab item header and read the new value.
    ''' </summary>
    Public Event TabItemHeaderBindingValueChanged As EventHandler
    Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        '- -- - -- - -- - -- - -- - -- - -- - -- - -- - -- - -- - -- - -- - -- -
    End Sub
    ''' <summary>
    ''' Gives callers in the same assembly access to the protected base check, always run against
    ''' this view model's application space.
    ''' </summary>
    Friend Sub CheckCommandHistoryPublic()
        Me.CheckCommandHistory(m_AppSpace)
    End Sub

    Private m_Header As String
    Public Property Header As String
        Get
            Return m_Header
        End Get
        Set(value As String)
            m_Header = value
            OnPropertyChanged("Header")
        End Set
    End Property

    Private m_AuftragList As DataView
    Public Property AuftragList As DataView
        Set(ByVal value As DataView)
            m_AuftragList = value
            OnPropertyChanged("AuftragList")
        End Set
        Get
            Return m_AuftragList
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents so the PropertyChanged and ListChanged handlers below move to whichever
    ''' view model is assigned through AuftragVM.
    ''' </summary>
    Private WithEvents m_AuftragVM As AuftraegeViewModel
    Private WithEvents m_AuftragMainVM As MainViewModel

    Public Property AuftragVM As AuftraegeViewModel
        Set(value As AuftraegeViewModel)
            m_AuftragVM = value
            ' The setter dereferences the new value, so it expects a non-null view model; it pins
            ' AssignIDType to "HID" because QueryAuftragList writes HID strings into AssignID.
            m_AuftragVM.AssignIDType = "HID"
        End Set
        Get
            Return m_AuftragVM
        End Get
    End Property
    Public Property AuftragMainVM As MainViewModel
        Set(value As MainViewModel)
            m_AuftragMainVM = value
        End Set
        Get
            Return m_AuftragMainVM
        End Get
    End Property

    Protected Overrides Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        Try
            ' Instances in a template region ignore all commands.
            If IsTemplateRegion Then Exit Sub
            '----------------------------------------
            Dim cmd As String = e.Command.Name
            Select Case cmd
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    If m_AuftragVM IsNot Nothing Then
                        ' The parameter must be a SingleEntryCommandParameter; any other type
                        ' throws InvalidCastException, which the Catch below reports to the user.
                        m_SelectedElement = DirectCast(e.Param, Framework.Core.SingleEntryCommandParameter).PIDXEntry
                        QueryAuftragList()
                        '-------------------------------------------------------
                        'Prüfen ob in Auftragsverwaltung was editiert wird:
                        If AuftragVM.Filters?.Count > 0 Then 'Nur wenn die Filter aktiv sind
                            'Aufträge-VM: - - - - - - - - - - -
                            '- -- - ----Aufträge Bearbeiten
                            If AuftragMainVM.AuftragEditVM?.Auftrag2Edit IsNot Nothing Then
                                ' A pending edit is resolved before the list reloads. A dirty edit
                                ' that can be saved is saved. A dirty edit that cannot be saved,
                                ' or a clean one, is cancelled.
                                If AuftragMainVM.AuftragEditVM.IsDirty Then
                                    If AuftragMainVM.AuftragEditVM.CommandSave.CanExecute(Nothing) Then
                                        '- -- - ----
                                        AuftragMainVM.AuftragEditVM.CommandSave.Execute(Nothing)
                                    Else
                                        AuftragMainVM.AuftragEditVM.CommandCancel.Execute(Nothing)
                                    End If
                                Else
                                    AuftragMainVM.AuftragEditVM.CommandCancel.Execute(Nothing)
                                End If
                            End If
                            '---------------------------------------------
                            'Die Liste der Aufträge neu laden:
                            AuftragVM.LoadAuftraege()

                        End If
                    End If
                ' A null parameter clears the selection, so QueryAuftragList falls back to a
                ' random GUID; otherwise the element is looked up by the GUID in the parameter.
                Case "WI_MGD_SelectMGDElement"
                    If m_AuftragVM IsNot Nothing Then
                        If e.Param Is Nothing Then
                            m_SelectedElement = Nothing
                        Else
                            Dim guid As String = DirectCast(e.Param, SingleEntryCommandParameter).GUID
                            m_SelectedElement = DataElements.SelectElement(m_ds, guid, "")
                        End If
                        ' Unlike the view/edit branch, this reload runs whether or not filters are
                        ' active and leaves any open edit untouched.
                        QueryAuftragList()
                        '-------------------------------------------------------
                        'Die Liste der Aufträge neu laden:
                        AuftragVM.LoadAuftraege()
                    End If
            End Select
        Catch ex As Exception
            ' Any failure in either branch is shown to the user rather than rethrown.
            ISH.LogHandler.ShowError(GetType(ATListTabViewModel), "Fehler beim Aktualisieren der Aufträge." & vbNewLine & ex.Message, "Aufträge...", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only sets AssignID and, with no selection, the header; the reload itself is left to the
    ''' caller (LoadAuftraege).
    ''' </summary>
    Private Sub QueryAuftragList()
        Try
            If m_SelectedElement Is Nothing Then
                m_AuftragVM.AssignID = Guid.NewGuid.ToString
                Header = "Aufträge"
            Else
                m_AuftragVM.AssignID = m_SelectedElement.HID.ToString()
            End If
        Catch ex As Exception
            ' On failure AssignID, the list and the header are all reset together, so the tab
            ' shows no stale element.
            m_AuftragVM.AssignID = ""
            AuftragList = Nothing
            Header = "Aufträge"
            ISH.LogHandler.ShowError(GetType(ATListTabViewModel), "Fehler beim Abfragen der Aufträge." & vbNewLine & ex.Message, "Aufträge...", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-derives AssignID whenever the order view model reports a new ShowAllElements value or a
    ''' new order list.
    ''' </summary>
    Private Sub m_AuftragVM_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_AuftragVM.PropertyChanged
        Select Case e.PropertyName
            Case "ShowAllElements", "Auftraege"
                QueryAuftragList()
        End Select
    End Sub



    Function GetDocPath() As String
        If m_SelectedElement IsNot Nothing Then
            ' Each "-" in the HID becomes a directory level, e.g. HID text "12-34" with root
            ' C:\Docs gives C:\Docs\12\34 on Windows.
            Return Path.Combine(m_AppSpace.DocumentRootFolder, m_SelectedElement.HID.ToString.Replace("-", IO.Path.DirectorySeparatorChar))
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' A Standort assignment is tried first, returning ID2 of the first assigned row. If the type
    ''' is not configured or no row exists, the RKV group ID looked up by HID is returned instead. A
    ''' PIDXViewEntry uses its OriginalHID, and an empty OriginalHID yields an empty string.
    ''' </summary>
    Function GetStandort() As String
        If m_SelectedElement IsNot Nothing Then
            Dim AssignTypeIDStandort As Guid = m_AppSpace.GetAssignTypeId(AssignTypeNames.Standort)
            If AssignTypeIDStandort <> Guid.Empty Then
                Dim tUebersicht As DataTable = DataElements.SelectAssignedElements(m_ds, m_AppSpace, AssignTypeIDStandort, {m_SelectedElement.HID.ToString}, DataElements.Side.Right, True)
                If tUebersicht IsNot Nothing AndAlso tUebersicht.Rows.Count > 0 Then
                    Return tUebersicht.Rows(0).Item("ID2").ToString
                End If
            End If
            Dim RKVGrpID As String = String.Empty
            If TypeOf Me.m_SelectedElement Is PIDXViewEntry Then
                Dim entry As PIDXViewEntry = m_SelectedElement
                If entry.OriginalHID <> String.Empty Then
                    RKVGrpID = DataElements.SelectRKVIDByHID(m_ds, New HID(entry.OriginalHID), True, "")
                End If
            Else
                RKVGrpID = DataElements.SelectRKVIDByHID(m_ds, m_SelectedElement.HID, True, "")
            End If
            Return RKVGrpID
        Else
            Return String.Empty
        End If
    End Function

    Function GetAnlage() As String
        If m_SelectedElement IsNot Nothing Then
            ' The names are joined by " - " and the HID is appended in parentheses with no space
            ' before it, e.g. "Site - Pump(12-34)".
            Return DataElements.SelectRecursiveNameFromElement(m_ds, m_SelectedElement.HID, " - ") & "(" & m_SelectedElement.HID.ToString & ")"
        Else
            Return String.Empty
        End If
    End Function


    ''' <summary>
    ''' The header query runs on the thread pool; the assignment after Await continues on the
    ''' caller's context, and exceptions from the task surface at Await and reach the Catch.
    ''' </summary>
    Private Async Sub m_AuftragVM_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles m_AuftragVM.ListChanged
        Try
            'Header bindung aktualisieren (wenn neue Daten geladen wurden)
            Header = Await System.Threading.Tasks.Task.Run(Function()
                                                               Return FMAuftragsverwaltung.GetHeaderTextForATVTab(m_ds, m_AuftragVM.AssignID, m_AuftragVM.ShowAllElements)
                                                           End Function)

            ' Raised after Header is set so the tab can rebind to the value just computed.
            RaiseEvent TabItemHeaderBindingValueChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ATListTabViewModel), "Fehler beim Abfragen der Auftragsstatus Übersicht: " & ex.Message, "Auftragsstatus Übersicht", ex)
        End Try
    End Sub


End Class
