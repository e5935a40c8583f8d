' Manages versions and the Liegenschaft records assigned to them. The constructor registers four
' commands and loads the version list. Choosing a SelectedVersion reloads LigAssigns for that
' version's HID, and each selection change re-evaluates which commands are enabled. Creating a
' version inserts a version element plus a companion group. Assigning writes an assignment and
' fills the version for each newly chosen ID. Deleting removes the Liegenschaft from the version
' before removing its assignment record.
Imports System.Windows
Imports System.Windows.Forms
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.RKVI
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Public Class RKVIMainViewModel
    Inherits ViewModelBase

    Private m_Versions As DataView
    Private m_LigAssigns As DataView
    Private m_SelectedVersion As DataRowView
    Private m_SelectedLigAssign As DataRowView
    Public Property Versions As DataView
        Get
            Return m_Versions
        End Get
        Set(Value As DataView)
            m_Versions = Value
            OnPropertyChanged("Versions")
        End Set
    End Property
    Public Property LigAssigns As DataView
        Get
            Return m_LigAssigns
        End Get
        Set(Value As DataView)
            m_LigAssigns = Value
            OnPropertyChanged("LigAssigns")
        End Set
    End Property
    Public Property SelectedVersion As DataRowView
        Get
            Return m_SelectedVersion
        End Get
        Set(Value As DataRowView)
            m_SelectedVersion = Value
            ' LigAssigns is reloaded before the change notification, so bindings see the list that
            ' matches the new selection.
            LoadLigAssigns()
            OnPropertyChanged("SelectedVersion")
            RaiseCanExecuteChanged()
        End Set
    End Property
    Public Property SelectedLigAssign As DataRowView
        Get
            Return m_SelectedLigAssign
        End Get
        Set(Value As DataRowView)
            m_SelectedLigAssign = Value
            OnPropertyChanged("SelectedLigAssign")
            RaiseCanExecuteChanged()
        End Set
    End Property

    Public Sub New(eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator,
                   appSpace As ApplicationSpace,
                   container As Unity.IUnityContainer,
                   ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        RegisterCommand(Of String)("CommandCreateVersion", AddressOf OnCreateVersion, AddressOf OnCanCreateVersion)
        RegisterCommand(Of String)("CommandAssignLieg", AddressOf OnAssignLieg, AddressOf OnCanAssignLieg)
        RegisterCommand(Of String)("CommandReloadVersions", AddressOf OnReloadVersions, AddressOf OnCanReloadVersions)
        RegisterCommand(Of String)("CommandDeleteLiegAssign", AddressOf OnDeleteLiegAssign, AddressOf OnCanDeleteLiegAssign)

        LoadVersions()
    End Sub
    Public Sub LoadVersions()
        Dim dt = DBLayerRKVI.GetVersions(m_ds)
        Versions = dt.DefaultView
    End Sub
    Public Sub LoadLigAssigns()
        ' Without a selected version, the empty HID is passed on to GetLiegAssigns.
        Dim tHID As String = ""
        If Not m_SelectedVersion Is Nothing Then
            tHID = m_SelectedVersion("HID").ToString
        End If
        LoadLigAssigns(tHID)
    End Sub
    Public Sub LoadLigAssigns(hid As String)
        Dim dt = DBLayerRKVI.GetLiegAssigns(m_ds, hid)
        LigAssigns = dt.DefaultView
    End Sub
    Private Sub OnCreateVersion(param As String)
        Try
            Dim tFDialog = FDialog.CreateDialog(Of NewElement)("Neue Version anlegen...", m_AppSpace.UnityContainer)
            Dim tVM = m_AppSpace.UnityContainer.Resolve(Of NewElementViewModel)()
            tFDialog.Topmost = True
            tFDialog.UIPart.ViewModel = tVM
            ' The new HID is the selected element's HID with the suffix from GetNewVersionHID
            ' appended.
            Dim tNewHID As String = DBLayerRKVI.GetNewVersionHID(m_ds)
            tVM.TypeUid = FixedGUIDs.RKVI_TypeID_Version
            tVM.RootHID = m_SelectedElement.HID.ToString
            tVM.MultiCreate = False
            tVM.NewHID = tVM.RootHID + tNewHID
            ' Cancelling the dialog returns before anything is written.
            If Not tFDialog.ShowDialog Then
                Return
            End If
            ' The norm comes from the session value FLMan_SelectedNorm, with Nothing as the
            ' default.
            Dim tNorm As String = CStr(ISH.SessionService.Get("FLMan_SelectedNorm", Nothing))
            ' Amount is used only when MultiCreate is false; otherwise a count of 1 is passed.
            DataElements.InsertElement(m_ds, tVM.NewHID, FixedGUIDs.RKVI_TypeID_Version, tVM.Name, tVM.Description, tVM.Comment, tVM.SerialNr, CInt(If(tVM.MultiCreate, 1, tVM.Amount)), "", m_AppSpace.SecurityProvider.UID, tNorm)
            ' Each new version gets a group element whose HID is the version HID plus "-TF".
            DataElements.InsertElement(m_ds, tVM.NewHID & "-TF", FixedGUIDs.RKVI_TypeID_Gruppe, "Teilflächen", "", "", "", 1, "", m_AppSpace.SecurityProvider.UID)
            MsgBox("Version erstellt!")
            LoadVersions()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Erstellen der neuen Version!", ex)
        End Try
    End Sub
    Private Function OnCanCreateVersion(param As String) As Boolean
        Return True
    End Function
    Private Sub OnAssignLieg(param As String)
        Try
            ' The user picks one or more Liegenschaften in a multi-select dialog that returns
            ' their IDs as one comma-separated string.
            Dim table = ISH.BLL.FMLiegenschaftsLayer.SelectLiegList(m_ds, True, PlugInManager.Instance.SecurityProvider)
            Dim DtSpalten As ISH.BLL.dtSpalten = New ISH.BLL.dtSpalten()
            DtSpalten.AddNeueSpalte("colLiegID", "LIEGID", "Liegid", 80, DataGridViewAutoSizeColumnMode.None)
            DtSpalten.AddNeueSpalte("colLiegenschaft", "Wirtschaftskoerper", "NAME", 180, DataGridViewAutoSizeColumnMode.Fill)

            Dim dlg = New ISH.BLL.FAuswahl(m_ds, "Auswahl Liegenschaften", Nothing, "Liegenschaftsauswahl", table, DtSpalten, "LIEGID")
            dlg.Mehrfachauswahl = True
            dlg.RueckgabeNumericOrString = ISH.BLL.EnumRueckgabeNumericOrString.StringOnly
            CType(dlg, Form).StartPosition = FormStartPosition.CenterParent
            CType(dlg, Form).ShowDialog()
            ' An empty result changes nothing and skips the reload.
            If Not dlg.AuswahlString = String.Empty Then
                Dim entries As String() = dlg.AuswahlString.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim resString As String = String.Empty
                Dim hid As String = m_SelectedVersion("HID").ToString
                For Each liegId As String In entries
                    ' Single quotes are stripped, so an entry like '12' becomes 12 before it is
                    ' compared and stored.
                    liegId = liegId.Replace("'", "")
                    ' Duplicates are checked against the currently loaded LigAssigns, which belong
                    ' to the selected version because selecting it reloads them.
                    Dim tRows = LigAssigns.Table.Select(String.Format("ID2 = '{0}'", liegId))
                    If tRows IsNot Nothing AndAlso tRows.Count = 0 Then
                        DBLayerRKVI.SetLiegAssign(m_ds, hid, liegId)
                        ' The assignment is recorded first, then the version is filled for that
                        ' Liegenschaft.
                        DBLayerRKVI.FillVersion(m_ds, hid, liegId)
                    Else
                        ' IDs that are already assigned are collected: selecting 12 and 15 with 15
                        ' present assigns 12 and reports "LiegIds: 15".
                        resString &= liegId & ","
                    End If
                Next
                If resString = String.Empty Then
                    MsgBox("Liegenschaften zugewiesen!")
                Else
                    MsgBox("Die Liegenschaften wurden bereis hinzugefügt!" & vbNewLine & "LiegIds: " & resString.TrimEnd(",".ToCharArray), MsgBoxStyle.Information)
                End If
                ' Reloaded so the list and later duplicate checks include the new assignments.
                LoadLigAssigns()
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Zuweisen der Liegenschaften!", ex)
        End Try
    End Sub
    Private Function OnCanAssignLieg(param As String) As Boolean
        ' Assigning needs a selected version because the handler reads its HID.
        Return SelectedVersion IsNot Nothing
    End Function
    Private Sub OnReloadVersions(param As String)
        Try
            LoadVersions()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Laden der Versionen!", ex)
        End Try
    End Sub
    Private Function OnCanReloadVersions(param As String) As Boolean
        Return True
    End Function
    Private Sub OnDeleteLiegAssign(param As String)
        Try

            If MsgBox("Möchten Sie die Zuweisung wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Zuweisung löschen...") = MsgBoxResult.Yes Then
                ' The Liegenschaft is removed from the version by its ID2 before the assignment
                ' row is deleted by its numeric ID. A non-numeric ID makes CInt throw, and the
                ' catch reports it.
                DBLayerRKVI.DeleteLiegFromVersion(m_ds, SelectedVersion("HID").ToString, SelectedLigAssign("ID2").ToString)
                DBLayerRKVI.DeleteLiegAssign(m_ds, CInt(SelectedLigAssign("ID").ToString))
            End If
            ' The list is reloaded whether or not the user confirmed.
            LoadLigAssigns()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Löschen der Zuweisung!", ex)
        End Try
    End Sub
    Private Function OnCanDeleteLiegAssign(param As String) As Boolean
        Return SelectedLigAssign IsNot Nothing
    End Function
End Class
