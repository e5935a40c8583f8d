' Lists the contracts assigned to one target, identified by AssignHID and AssignUID, and lets the
' user assign more or remove an assignment. LoadVertraege fetches the contracts off the UI thread,
' drops rows the user may not read by project, and publishes the result as VertragView. Both
' commands reload through LoadData after writing. Double-clicking a row switches to the process
' document plugin for that contract.
Imports System.ComponentModel

Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Commands


Imports ISH
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports ISH.BLL
Imports GarlaRen
Imports TORRANOR.Framework.Core

Public Class ucVertragAssignViewModel
    Inherits ViewModelBase

    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As TORRANOR.Framework.Core.ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        m_CommandAssignExistingDoc = New DelegateCommand(Of Object)(AddressOf OnAssignDoc, AddressOf OnCanAssignDoc)
        ' Delete uses the assign command's can-execute check, so both are disabled in a template
        ' region.
        m_CommandDeleteAssign = New DelegateCommand(Of Object)(AddressOf OnDeleteAssign, AddressOf OnCanAssignDoc)

        ' AssignHID and AssignUID are still Nothing here, so this first load only clears
        ' VertragView. Rows appear only once both are set and LoadData runs again.
        LoadData()
        CheckCommandHistory(appSpace)

    End Sub

    Public Const ProvidedName As String = "ProzessDokumente"
    Public Const ProvidedNameShowVersicherung As String = "ProzessDokumenteShowVersicherung"

    ''' <summary>
    ''' Field initialisers run after MyBase.New but before the rest of the constructor, so both
    ''' policies exist when the constructor calls LoadData.
    ''' </summary>
    Private m_SecPolicy As Secure.Interface.ISecurityPolicy = DRARALIOSecurityProvider.GetInheritedSecPolicy("ProzessDokumente_TORRANOR")

    Private m_SecPolicyShowVersicherung As Secure.Interface.ISecurityPolicy = DRARALIOSecurityProvider.GetInheritedSecPolicy("ProzessDokumenteShowVersicherung_TORRANOR")

    Public Sub LoadData()
        LoadVertraege()
    End Sub

#Region "View"
    Private m_VertragView As DataView
    Public Property VertragView As DataView
        Get
            Return m_VertragView
        End Get
        Set(value As DataView)
            m_VertragView = value
            OnPropertyChanged("VertragView")
        End Set
    End Property
    Private m_SelectedVertrag As DataRowView
    Public Property SelectedVertrag As DataRowView
        Get
            Return Me.m_SelectedVertrag
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedVertrag = value
            OnPropertyChanged("SelectedVertrag")
        End Set
    End Property
#End Region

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
        Set(ByVal value As String)
            m_AssignHID = value
            OnPropertyChanged("AssignHID")
        End Set
    End Property

    Public Sub Row_DoubleClick()
        ' Does nothing without a selection. Otherwise it passes the row's AutoID to the plugin
        ' switch.
        If Not m_SelectedVertrag Is Nothing Then PlugInManager.PluginSwitch.SwitchPluginProzessDokumente(m_SelectedVertrag.Item("AutoID"))
    End Sub

#Region "Commands"

    Private m_CommandAssignExistingDoc As DelegateCommand(Of Object)
    Public Property CommandAssignExistingDoc As DelegateCommand(Of Object)
        Get
            Return m_CommandAssignExistingDoc
        End Get
        Set(value As DelegateCommand(Of Object))
            m_CommandAssignExistingDoc = value
        End Set
    End Property

    Private m_CommandDeleteAssign As DelegateCommand(Of Object)
    Public Property CommandDeleteAssign As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteAssign
        End Get
        Set(value As DelegateCommand(Of Object))
            m_CommandDeleteAssign = value
        End Set
    End Property
#End Region

#Region "Doc zuweisen"
    Private Function OnCanAssignDoc(parama As Object) As Boolean
        If IsTemplateRegion() Then Return False

        Return True
    End Function

    ''' <summary>
    ''' The dialog is configured through prodoc before it is shown. Its selection is read back from
    ''' prodoc.SelectedDocuments, and each contract is assigned by its VertragsID under the current
    ''' AssignHID and AssignUID.
    ''' </summary>
    Private Sub OnAssignDoc(parama As Object)

        Try
            Dim prodoc As New VertragMain(True, False)
            Dim propliste As New FProzessDocList(prodoc)

            prodoc.FromWI = True
            prodoc.AssignHID = AssignHID
            prodoc.HideDetails = True

            ' Sizes the dialog to 90% of its screen, e.g. 1728 by 972 on a 1920 by 1080 screen.
            propliste.Width = System.Windows.Forms.Screen.FromControl(propliste).Bounds.Width * 0.9
            propliste.Height = System.Windows.Forms.Screen.FromControl(propliste).Bounds.Height * 0.9

            If propliste.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                'zuweisen
                For Each dr As DataRowView In prodoc.SelectedDocuments
                    FMProzessDokumente.AssignPMDocToHID(m_ds, dr!VertragsID, AssignHID, AssignUID)
                Next

                ' Runs only after every selected contract has been assigned. An exception partway
                ' through skips the reload and the success message.
                LoadData()
                MsgBox("Verträge wurden erfolgreich zugewiesen.", MsgBoxStyle.Information, "Zuweisen...")
            End If

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(ucVertragAssignView), "Fehler beim laden der Vertragsauswahl.", ex)
        End Try

    End Sub

    Private Sub OnDeleteAssign(parama As Object)
        Try
            ' The parameter must be the row's DataRowView. Anything else fails the cast and is
            ' reported by the catch below.
            Dim sId As String = DirectCast(parama, DataRowView).Item("VertragsID").ToString()

            If System.Windows.MessageBox.Show("Möchten Sie die Vertragszuweisung wirklich entfernen?", "Zuweisung entfernen", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then
                ' The assignment is removed only after Yes, and the reload then drops the row from
                ' the list.
                FMProzessDokumente.DeletePMDocToHIDAssign(m_ds, sId, AssignHID)
                LoadData()
            End If
        Catch ex As Exception
            Call LogHandler.ShowError(GetType(ucVertragAssignView), "Fehler beim laden der Vertragsauswahl.", ex)
        End Try

    End Sub

#End Region

#Region "Load async"
    ''' <summary>
    ''' This is an Async Sub, so callers, including the constructor, do not wait for it. In VB a
    ''' Nothing string compares equal to String.Empty, so an unset ID also clears the view.
    ''' </summary>
    Private Async Sub LoadVertraege()
        Try
            If AssignHID = String.Empty OrElse AssignUID = String.Empty Then
                VertragView = Nothing
                Exit Sub
            End If


            ' The query runs on the thread pool. It passes the assignment IDs and the AllowWrite
            ' flag of the ShowVersicherung policy.
            Dim dt As DataTable = Await System.Threading.Tasks.Task.Run(Function() FMProzessDokumente.GetVertraege(m_ds, "Bitte wählen", False, False, False, False, False, False, AssignHID, False, Date.MinValue, Date.MinValue, False, 0.0, 0.0, False, False, m_SecPolicyShowVersicherung.AllowWrite, AssignUID, Nothing))

            ' Per-row read checks apply only when the group level is above 100. At 100 or below,
            ' every fetched contract is shown.
            If m_SecPolicy.GroupLevel > 100 Then
                Dim removeDocsArray As New ArrayList
                For Each row As DataRow In dt.Rows
                    Try
                        'Fehlende RKV-Nr wie "zugriff für alle" behandeln
                        If IsDBNull(row.Item("rkvid")) OrElse row.Item("rkvid") = "" Then
                            Continue For
                        End If
                        ' Each row that has an rkvid gets its own project-dependent policy. Any
                        ' exception here is swallowed, and the row stays in the list.
                        Dim secpol As Secure.Interface.ISecurityPolicy = DRARALIOSecurityProvider.GetInheritedSecPolicyProjectDependend("ProzessDokumente_TORRANOR", row.Item("rkvid"))
                        If Not secpol.AllowRead Then removeDocsArray.Add(row)
                    Catch ex As Exception
                    End Try
                Next
                ' Rows are removed in a second pass because removing from dt.Rows inside the For
                ' Each over it would break the enumeration.
                For Each [rem] As System.Data.DataRow In removeDocsArray
                    dt.Rows.Remove([rem])
                Next
            End If

            VertragView = dt.DefaultView

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucVertragAssignView), "Fehler beim Laden der Verträge. " & ex.Message, ex)
        End Try
    End Sub
#End Region
End Class
