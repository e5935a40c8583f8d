' Shows, in a tab, the contracts assigned to the currently selected element's HID, using an
' embedded GarlaRen.VertragMain grid. The selected element comes from view and edit commands,
' taken first from the command history in the constructor and later through OnCommandExecuted.
' That step stores m_SelectedElement and sets the grid's AssignHID, and the assign, delete and
' header code all read both. Assigning opens a reusable picker dialog, and a grid context menu
' removes an assignment or jumps to the assigned element. After every change SetHeader recomputes
' the tab header and raises TabItemHeaderBindingValueChanged.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Secure.Interface
Imports Microsoft.Practices.Unity
Imports System.Windows

Public Class PMDocTabViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase

    Public Event TabItemHeaderBindingValueChanged As EventHandler
    Dim m_VertragMain As GarlaRen.VertragMain
    Dim m_Eventtoken As SubscriptionToken
    Dim m_SecPol As ISecurityPolicy
    Private m_Header As String = String.Empty
    Private m_CommandAssignExistingDoc As DelegateCommand(Of Object)
    Private m_VertragMainControl As GarlaRen.VertragMain
    Private m_Form As ISH.BLL.FProzessDocList
    Private m_AssignButtonVisibility As System.Windows.Visibility
    Private WithEvents m_VertragVM As GarlaRen.VertragMain
#Region "Properties"
    Public Sub New(ByVal eventaggregator As IEventAggregator, appSpace As TORRANOR.Framework.Core.ApplicationSpace,
                   ByVal container As IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        m_VertragMain = New GarlaRen.VertragMain(False, True)
        m_VertragMain.HideHeader()

        m_VertragMain.PlugInManager = container.Resolve(Of ISH.PlugInLib.PlugInManager)()

        Dim cms As New Windows.Forms.ContextMenuStrip
        ' The grid itself is stored in each item's Tag, and OnDeletePMDocAssign reads the grid
        ' back from its sender's Tag.
        cms.Items.Add("Zuweisung zu externen Element löschen", Nothing, AddressOf OnDeletePMDocAssign).Tag = m_VertragMain
        cms.Items.Add(New System.Windows.Forms.ToolStripSeparator)
        cms.Items.Add("Springe zu Element", Nothing, AddressOf OnJumpToAssignedElement).Tag = m_VertragMain

        m_VertragMain.DataGridContextMenu = cms


        m_CommandAssignExistingDoc = New DelegateCommand(Of Object)(AddressOf OnAssignDoc, AddressOf OnCanAssignDoc)

        m_SecPol = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy("ProzessDokumente_TORRANOR")

        ' The assign button is visible only when the inherited security policy allows writing.
        AssignButtonVisibility = If(m_SecPol.AllowWrite, Windows.Visibility.Visible, Windows.Visibility.Collapsed)

        ' CheckCommandHistory can already call SetHeader through OnCommandExecuted. The second
        ' call makes sure the header is also set when no matching history entry exists.
        CheckCommandHistory(appSpace)
        SetHeader()
    End Sub


    Protected Overrides Sub CheckCommandHistory(appSpace As ApplicationSpace)
        For i As Integer = 0 To appSpace.CommandHistory.Count - 1 'Mit der For-Schleife wird historie durchlaufen.
            ' In a template region no entry is looked at, so nothing is selected and the header is
            ' built from the grid's initial AssignHID.
            If Not IsTemplateRegion Then
                If appSpace.CommandHistory(i).Key = "TORRANOR_Object_View" Or appSpace.CommandHistory(i).Key = "TORRANOR_Object_Edit" Then
                    ' The entry's value must be a SingleEntryCommandParameter or Nothing, because
                    ' CType throws for any other type. A Nothing value ends the search instead of
                    ' moving on to older entries.
                    Dim param As SingleEntryCommandParameter = CType(appSpace.CommandHistory(i).Value, SingleEntryCommandParameter)
                    If param Is Nothing Then Exit For
                    ' Edit entries are also sent as TORRANOR_Object_View, because OnCommandExecuted
                    ' treats both names the same.
                    OnCommandExecuted(New TORRANOR.Framework.Core.Events.CommandExecutedEventArgs(param, m_AppSpace.GetCommand("TORRANOR_Object_View")))
                    Exit For 'da die neueste bereits gefunden ist, wird die Schleife verlassen
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Errors are shown. If the lookup throws, AssignHID and the header keep their previous
    ''' values.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        Try
            Dim cmdName As String = e.Command.Name
            If cmdName = "TORRANOR_Object_View" OrElse cmdName = "TORRANOR_Object_Edit" Then
                If m_VertragMain IsNot Nothing Then
                    Dim guid As String = CType(e.Param, SingleEntryCommandParameter).GUID
                    ' m_SelectedElement is replaced before AssignHID is set. OnAssignDoc and
                    ' OnDeletePMDocAssign then use this element's HID.
                    m_SelectedElement = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, guid, "")
                    m_VertragMain.AssignHID = m_SelectedElement.HID.ToString
                    m_CommandAssignExistingDoc.RaiseCanExecuteChanged()
                    SetHeader()
                End If
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(PMDocTabViewModel), "Fehler beim Laden der Verträge." & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Function OnCanAssignDoc(ByVal param As Object) As Boolean
        ' Assigning is refused only in a template region. Selecting an element is not checked
        ' here.
        If IsTemplateRegion Then Return False
        Return True
    End Function

    Private Sub OnAssignDoc(ByVal parama As Object)
        Try
            ' The picker control and its form are created on first use and reused afterwards, so
            ' their size and state carry over between calls.
            If m_VertragMainControl Is Nothing Then
                m_VertragMainControl = New GarlaRen.VertragMain(True, False)
                m_VertragMainControl.HideDetails = True
            End If

            If m_Form Is Nothing Then
                m_Form = New ISH.BLL.FProzessDocList(m_VertragMainControl)
                m_Form.Height = 750
                m_Form.Width = 1250
            End If

            ' The picker is pointed at the current element's HID each time, because the element
            ' may have changed since the last call.
            m_VertragMainControl.AssignHID = m_SelectedElement.HID.ToString


            m_VertragMainControl.HideDetails = True
            If m_Form.ShowDialog = System.Windows.Forms.DialogResult.OK Then

                For Each v In m_VertragMainControl.SelectedDocuments
                    ' Assignments are made one at a time. If one throws, the earlier ones stay
                    ' saved and the catch shows the error without reloading the grid.
                    ISH.BLL.FMProzessDokumente.AssignPMDocToHID(m_ds, CInt(v.Item("VertragsID")), m_SelectedElement.HID.ToString, Nothing)
                Next

                m_VertragMain.ReloadDatenMitComboReload()
                SetHeader()

                MsgBox("Verträge wurden erfolgreich zugewiesen.", MsgBoxStyle.Information, "Zuweisen...")
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(PMDocTabViewModel), "Fehler beim laden der Vertragsauswahl.", ex)
        End Try
    End Sub

    Private Sub OnDeletePMDocAssign(ByVal sender As Object, ByVal e As EventArgs)
        Dim vm As GarlaRen.VertragMain = sender.Tag

        If vm.SelectedRow IsNot Nothing Then

            Dim VertragsID As Integer = CInt(vm.SelectedRow("VertragsID"))

            ' c counts the HIDs the contract is assigned to, and i reports whether it is a WI
            ' document.
            Dim c As Integer = CInt(ISH.BLL.FMProzessDokumente.SelectMDocHIDAssignCount(m_ds, VertragsID))
            Dim i As Boolean = ISH.BLL.FMProzessDokumente.IsWIDocument(m_ds, VertragsID)

            ' Only the last assignment of a WI document is protected. For example, c=1 and i=True
            ' is refused, while c=1 with i=False, or c=2 with i=True, may be deleted.
            If c > 1 Or Not i Then

                If MsgBox("Wollen Sie die Zuweisung wirklich löschen?", CType(MsgBoxStyle.Question + MsgBoxStyle.YesNo, MsgBoxStyle), "Zuweisung löschen...") = MsgBoxResult.Yes Then
                    ISH.BLL.FMProzessDokumente.DeletePMDocToHIDAssign(m_ds, CInt(vm.SelectedRow("VertragsID")), m_SelectedElement.HID.ToString)

                    m_VertragMain.ReloadDatenWithoutRowChangeSupress()
                    SetHeader()

                    MsgBox("Zuweisung wurde erfolgreich gelöscht.", MsgBoxStyle.Information, "Zuweisung löschen...")
                End If
            Else
                MsgBox("Diese Vertragszuweisung kann nicht aufgehoben werden, da es die letzte Zuweisung ist.", MsgBoxStyle.Exclamation, "Zuweisung löschen...")
            End If
        End If
    End Sub

    Private Sub OnJumpToAssignedElement(ByVal sender As Object, ByVal e As EventArgs)
        ' Unlike the delete handler, this one reads the grid from the field rather than from the
        ' sender's Tag.
        If m_VertragMain Is Nothing Then Exit Sub
        If m_VertragMain.SelectedRow Is Nothing Then Exit Sub

        Dim strHID As String = m_VertragMain.SelectedRow("HID").ToString
        If Not strHID = String.Empty Then
            ' Rows with an empty HID are ignored. Otherwise the element is loaded by HID so that
            ' its GUID and the element itself go into the parameter for the object-tree selection
            ' command.
            Dim cmd As TORRANOR.Framework.Core.UICommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
            Dim element = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, New TORRANOR.Framework.Core.HID(strHID), "")

            cmd.Execute(New TORRANOR.Framework.Core.SingleEntryCommandParameter(strHID.ToString, element.GUID, element))
        End If
    End Sub


    Public Property CommandAssignExistingDoc As DelegateCommand(Of Object)
        Get
            Return m_CommandAssignExistingDoc
        End Get
        Set(value As DelegateCommand(Of Object))
            m_CommandAssignExistingDoc = value
        End Set
    End Property

    Property VertragMain As Object
        Get
            Return m_VertragMain
        End Get
        Set(value As Object)
            ' The value is converted to GarlaRen.VertragMain when it is stored, so it must be that
            ' type or Nothing.
            m_VertragMain = value
            OnPropertyChanged("VertragMain")
        End Set
    End Property

    Property AssignButtonVisibility As System.Windows.Visibility
        Get
            Return m_AssignButtonVisibility
        End Get
        Set(value As System.Windows.Visibility)
            m_AssignButtonVisibility = value
            OnPropertyChanged("AssignButtonVisibility")
        End Set
    End Property


    Public Property Header() As String
        Get
            Return m_Header
        End Get
        Set(ByVal value As String)
            m_Header = value
            OnPropertyChanged("Header")
        End Set
    End Property

#End Region

    Public Sub SetHeader()
        ' The bracketed text comes from GetHeaderForVertrag for the grid's current AssignHID. The
        ' event lets the hosting tab refresh its header, which bindings on Header alone may not
        ' reach.
        Header = "Verträge (" & ISH.BLL.FMProzessDokumente.GetHeaderForVertrag(m_ds, m_VertragMain.AssignHID) & ")"
        RaiseEvent TabItemHeaderBindingValueChanged(Me, EventArgs.Empty)
    End Sub
End Class
