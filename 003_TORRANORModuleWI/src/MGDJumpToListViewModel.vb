' Keeps track of the most recently viewed or edited entry and exposes a command that selects that
' entry's parent in the object tree. When the view model is built, it searches the application's
' command history for the latest view or edit command and replays it through OnCommandExecuted,
' which stores the entry in m_SelectedElement. Later view and edit events keep that field up to
' date. OnJumpToList reads the field, works out the parent HID and runs the tree selection command
' with it.
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports ISH.LogHandler
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity

Public Class MGDJumpToListViewModel
    Inherits ViewModelBase


#Region "Variables"
    Private m_CommandJumpToList As DelegateCommand(Of Object)
#End Region


#Region " Public Properties "


    Public ReadOnly Property CommandJumpToList() As DelegateCommand(Of Object)
        Get
            Return m_CommandJumpToList
        End Get
    End Property

#End Region



#Region "Constructor"
    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        ' No can-execute predicate is supplied, so the command is always enabled, even before any
        ' entry has been recorded.
        m_CommandJumpToList = New DelegateCommand(Of Object)(AddressOf OnJumpToList)

        ' Seeds m_SelectedElement from commands that ran before this view model existed.
        CheckCommandHistory(m_AppSpace)

    End Sub
#End Region

#Region "Protected Methods"
    Protected Overrides Sub CheckCommandHistory(appSpace As ApplicationSpace)

        LogDebug(Me.GetType(), "CommandHistory Length:" & appSpace.CommandHistory.Count)
        ' Walks from the newest entry to the oldest, so only the latest view or edit entry is
        ' used.
        For i As Integer = appSpace.CommandHistory.Count - 1 To 0 Step -1

            If appSpace.CommandHistory.Item(i).Key = "TORRANOR_Object_View" Or appSpace.CommandHistory.Item(i).Key = "TORRANOR_Object_Edit" Then

                Dim info As SingleEntryCommandParameter = CType(appSpace.CommandHistory.Item(i).Value, SingleEntryCommandParameter)
                ' If the newest match has no parameter, the search stops instead of trying older
                ' entries, and m_SelectedElement keeps its previous value.
                If info Is Nothing Then
                    Exit For
                End If

                ' The replay always uses the View command, even for an Edit entry;
                ' OnCommandExecuted handles both names the same way.
                OnCommandExecuted(New TORRANOR.Framework.Core.Events.CommandExecutedEventArgs(info, appSpace.GetCommand("TORRANOR_Object_View")))
                Return
            End If
        Next
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        ' Any exception, such as a parameter of another type, is swallowed and the previous
        ' selection is kept.
        Try
            LogDebug(GetType(MGDJumpToListViewModel), "CommandExecuted: " & e.Command.Name)
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    m_SelectedElement = CType(e.Param, TORRANOR.Framework.Core.SingleEntryCommandParameter).PIDXEntry
            End Select
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Command handler"
    Private Sub OnJumpToList(param As Object)

        Dim docTreeCmd As TORRANOR.Framework.Core.UICommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")

        If docTreeCmd IsNot Nothing Then

            Dim parentHid As String = ""

            ' For a view entry that has an OriginalHID, the parent comes from the element that HID
            ' resolves to, not from the view entry's own HID.
            If TypeOf m_SelectedElement Is PIDXViewEntry AndAlso CType(m_SelectedElement, PIDXViewEntry).OriginalHID <> String.Empty Then
                parentHid = HID.GetHIDParent(DataElements.SelectElement(m_ds, New HID(CType(m_SelectedElement, PIDXViewEntry).OriginalHID), "").HID.ToString)
            ElseIf m_SelectedElement IsNot Nothing Then
                parentHid = HID.GetHIDParent(m_SelectedElement.HID.ToString)
            End If

            ' parentHid stays empty when nothing is selected, and then no tree selection runs.
            If parentHid <> String.Empty Then

                Dim tn_selected = DataElements.SelectElement(m_ds, New HID(parentHid), "")

                'Select Documenttree
                docTreeCmd.Execute(New TORRANOR.Framework.Core.SingleEntryCommandParameter(tn_selected.HID, tn_selected.GUID, tn_selected))

            End If
        End If

    End Sub
#End Region

End Class
