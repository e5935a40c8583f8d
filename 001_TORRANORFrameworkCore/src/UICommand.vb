' Prism composite command that adds a named, app-space-bound UI command with text, tooltip and a
' security check. CanExecute combines the registered child commands with Test, which lets
' CanCommandExecuteEvent subscribers veto and asks the app space's security provider by command id
' and, where the parameter carries one, an element HID. A veto is stored in LastError rather than
' disabling the command. When no error is stored, Execute runs the children, logs, records the
' call in the command history and publishes CommandExecutedEvent; otherwise it shows the error in
' a message box.
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.UnityExtensions
Imports TORRANOR.Framework.Core.Events

Public Class UICommand
    Inherits CompositeCommand

    ''' <summary>
    ''' Container for command-name constants; Test matches m_Name against Assign and DeleteAssign to
    ''' choose the AssignCommandParameter check.
    ''' </summary>
    Public Structure Commands
        Const Documents_Show = "Documents_Show"
        Const Documents_Add = "Documents_Add"
        Const Documents_Edit = "Documents_Edit"
        Const Documents_Delete = "Documents_Delete"
        Const NewCommand As String = "TORRANOR_Object_New"
        Const ShowCreationPanelCommand As String = "TORRANOR_Show_Creation_Panel"

        Const DeleteCommand As String = "TORRANOR_Object_Delete"

        Const RemoveElementCommand As String = "TORRANOR_Object_Remove"

        Const RestoreCommand As String = "TORRANOR_Object_Restore"
        Const IGP_RestoreCommand As String = "IGP_Object_Restore"

        Const EditCommand As String = "TORRANOR_Object_Edit"
        Const ViewCommand As String = "TORRANOR_Object_View"
        Const CopyCommand As String = "TORRANOR_Object_Copy"
        Const PositionCommand As String = "TORRANOR_Object_Position"
        Const AddRootElementCommand As String = "TORRANOR_Object_AddRoot"
        Const SaveCommand As String = "TORRANOR_Save"
        Const CancelCommand As String = "TORRANOR_Cancel"

        Const Assign As String = "TORRANOR_Assign"
        Const DeleteAssign As String = "TORRANOR_DeleteAssign"

        Const SelectInObjectTree As String = "TORRANOR_SelectInObjectTree"

        Const ShowTypeEdit As String = "TORRANOR_ShowTypeEdit"

        Const SaveTypeEdit As String = "TORRANOR_SaveTypeEdit"
        ''' <summary>
        ''' Wechselt zwischen Typ- und Templateeditor
        ''' </summary>
        ''' <remarks></remarks>
        Const ShowTypeEditTemplateEdit As String = "TORRANOR_ShowTypeEditTemplateEdit"

        Const ShowDeletedElements As String = "TORRANOR_ShowDeletedElements"
        Const ShowInactiveElements As String = "TORRANOR_ShowInactiveElements"
        Const ShowBGHElements As String = "TORRANOR_ShowBGHElements"

        'Client
        Const ShowCopyElement As String = "TORRANOR_ShowCopyElement"

        ' Objektdatenblatt
        ''' <summary>
        ''' Zeigt den Dialog zum Editieren des Attributs Sortierung.
        ''' </summary>
        ''' <remarks></remarks>
        Const ShowPIDXSortOrderDialog As String = "TORRANOR_ShowPIDXSortOrderDialog"

        ' Templateverarbeitung
        Const EditTemplates As String = "TORRANOR_EditTemplates"
        Const ShowTemplates As String = "TORRANOR_ShowTemplates"
        Const CreateTemplateFromElement As String = "TORRANOR_CreateTemplateFromElement"

        ' Musterliegenschaft
        Const SyncMusterliegenschaft As String = "TORRANOR_SyncMusterliegenschaft"

        Const AlterNewHID As String = "TORRANOR_AlterNewHID"

        ' Folgeobjekte
        Const CreateSuccessorElement As String = "TORRANOR_CreateSuccessorElement"
        Const AssignSuccessorElement As String = "TORRANOR_AssignSuccessorElement"

        ' Datatyp Bauteil
        ''' <summary>
        ''' Bauteil deaktivieren.
        ''' </summary>
        ''' <remarks></remarks>
        Const DeactivateElement As String = "TORRANOR_DeactivateElement"
        Const ChangeType As String = "TORRANOR_ChangeType"
        Const ManageLookup As String = "TORRANOR_ManageLookup"
        ''' <summary>
        ''' Emulate DDX in ObjectTree via own Command.
        ''' </summary>
        ''' <remarks></remarks>
        Const ObjectTreeDoubleClick As String = "TORRANOR_ObjectTreeDoubleClick"


        ' Für Wiederholungsimport MT
        Const WI_Request_Start_MT As String = "WI_Request_Start_MT"
        Const WI_Request_Close_MT As String = "WI_Request_Close_MT"
        Const WI_Request_Abort_MT As String = "WI_Request_Abort_MT"
        Const WI_Get_LastDateProcessed As String = "WI_Get_LastDateProcessed"
        Const WI_MGD_SelectMGDElement As String = "WI_MGD_SelectMGDElement"


        'Speichern Hinweisschilder in den Menuband aufnehmen
        Const SaveCommandHinweisschilder As String = "TORRANOR_SaveHinweisschilder"


        'BGH

        Const BGH_AcceptElement As String = "BGH_AcceptElement"

        ''' <summary>
        ''' A VB Structure must declare at least one instance member, so this field lets the
        ''' constant holder compile.
        ''' </summary>
        Private Dummy As Integer
    End Structure

    ' --> a bit more Code
    ' --> this code implements something comparable to a unit of work
    ' -- could also be extended to >> Undo / Redo function

    Private m_Name As String
    Private m_Id As Integer
    Private m_Text As String
    Private m_ToolTip As String
    Private m_AppSpace As ApplicationSpace
    ''' <summary>
    ''' Reset and filled by Test during CanExecute and read by Execute; holds the veto message, or
    ''' stays empty when nothing vetoes.
    ''' </summary>
    Private m_LastError As String

    Public Sub New(Id As Integer, Name As String, Text As String, Tooltip As String, appSpace As ApplicationSpace)
        m_Name = Name
        m_Id = Id
        m_ToolTip = Tooltip
        m_Text = Text
        m_AppSpace = appSpace

    End Sub

    ''' <summary>
    ''' Copies identity, texts and app space from another command; LastError and registered child
    ''' commands are not carried over.
    ''' </summary>
    Public Sub New(Cmd As UICommand)
        m_Name = Cmd.Name
        m_Id = Cmd.Id
        m_ToolTip = Cmd.ToolTip
        m_Text = Cmd.Text
        m_AppSpace = Cmd.AppSpace
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return m_Text
        End Get
    End Property

    Public ReadOnly Property ToolTip As String
        Get
            Return m_ToolTip
        End Get
    End Property

    Public ReadOnly Property Id As Integer
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property AppSpace As ApplicationSpace
        Get
            Return m_AppSpace
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            Return m_LastError
        End Get
    End Property

    Public Overrides Function CanExecute(parameter As Object) As Boolean

        Dim RetVal As Boolean
        m_LastError = String.Empty
        ' And, not AndAlso, so Test always runs and refreshes m_LastError even when no child is
        ' executable; a command with no registered children counts as executable if Test passes.
        RetVal = (MyBase.CanExecute(parameter) OrElse RegisteredCommands.Count = 0) _
                And Test(parameter)
        CanExecute = RetVal
    End Function


    Public Overrides Sub Execute(parameter As Object)

        ' Execute does not re-check; it uses the m_LastError left by the most recent CanExecute
        ' call, whatever parameter that call had.
        If m_LastError = String.Empty Then
            MyBase.Execute(parameter)

            ISH.LogHandler.LogDebug(GetType(UICommand), "UICommand Executed: " & Me.Name)

            ' History is recorded and the event published even without registered children, since
            ' the base Execute then runs nothing.
            AddCommand2History(parameter)
            ' >> publish a event here
            UnityContainerHelper.TryResolve(Of IEventAggregator)(Infrastructure.AppSpaces(m_AppSpace.Id).UnityContainer).GetEvent(Of CommandExecutedEvent).Publish(New CommandExecutedEventArgs(parameter, Me))
        Else
            ' A vetoed command reaches here: CanExecute returned True, so the control stays
            ' enabled and the click shows the collected reasons instead of running.
            MsgBox(m_LastError, MsgBoxStyle.Exclamation, "Befehl ausführen...")
        End If

    End Sub

    ''' <summary>
    ''' Public entry for raising CanExecuteChanged, since OnCanExecuteChanged is protected; bound
    ''' controls then call CanExecute again, which re-runs Test and refreshes LastError.
    ''' </summary>
    Public Sub RaiseCanExecuteChanged()
        OnCanExecuteChanged()
    End Sub

    Protected Overrides Sub OnCanExecuteChanged()
        MyBase.OnCanExecuteChanged()
    End Sub

#Region " private stuff "

    ''' <summary>
    ''' Returns the security verdict, except that a subscriber veto on an allowed command becomes
    ''' True plus a stored message; template entries return True before any veto is considered.
    ''' </summary>
    Private Function Test(param As Object) As Boolean

   
        Dim canExecute As Boolean
        Dim args As CanCommandExecuteEventsArgs = New CanCommandExecuteEventsArgs(m_AppSpace.Id, m_Name, param)
        ' Subscribers are asked only once the app space is loaded; before that no subscriber
        ' touches args.
        If m_AppSpace.IsLoaded Then
            UnityContainerHelper.TryResolve(Of IEventAggregator)(m_AppSpace.UnityContainer).GetEvent(Of CanCommandExecuteEvent).Publish(args)
        End If

        Select Case m_Name
            Case Commands.DeleteAssign, Commands.Assign
                If (IsNothing(param) = False) AndAlso TypeOf param Is AssignCommandParameter Then
                    Dim assignParameter As AssignCommandParameter = param
                    ' A missing or differently typed parameter leaves canExecute False, so Assign
                    ' and DeleteAssign need an AssignCommandParameter to be enabled.
                    canExecute = Me.m_AppSpace.SecurityProvider.IsCommandAviable(m_Id, assignParameter.Id1)
                End If

            Case Else

                If (IsNothing(param) = False) AndAlso TypeOf param Is SingleEntryCommandParameter Then

                    Dim p As SingleEntryCommandParameter = param

                    ' View entries are checked against their OriginalHID rather than the
                    ' parameter's HID.
                    If TypeOf (p.PIDXEntry) Is PIDXViewEntry Then
                        ' Es handelt sich um eine View-Eintrag, also den herkömmlichen Check machen:

                        Dim origHID As String = DirectCast(p.PIDXEntry, PIDXViewEntry).OriginalHID

                        canExecute = m_AppSpace.SecurityProvider.IsCommandAviable(m_Id, origHID)

                    Else
                        If TypeOf (p.PIDXEntry) Is PIDXTemplateEntry Then
                            ' Template entries skip both the security provider and any subscriber
                            ' veto.
                            Return True
                        Else
                            canExecute = m_AppSpace.SecurityProvider.IsCommandAviable(m_Id, p.HID.ToString)
                        End If

                    End If


 
                Else
                    ' Without a SingleEntryCommandParameter only the command id is checked, with
                    ' no element context.
                    canExecute = m_AppSpace.SecurityProvider.IsCommandAviable(m_Id)
                End If
        End Select

        ' Example: the provider allows and a subscriber sets CanExecute False with reasons A and
        ' B; Test returns True and LastError holds the German header line, then A and B on
        ' separate lines. If the provider denies, the reasons are ignored and False is returned
        ' with LastError empty.
        If args.CanExecute = False AndAlso canExecute = True Then
            Dim em As String = String.Empty
            em = Join(args.Reasons.ToArray, vbNewLine)
            em = "Der Befehl darf oder kann nicht ausgeführt werden." & vbNewLine &
                       em
            m_LastError = em
            Return True
        Else
            Return canExecute
        End If

    End Function


    ''' <summary>
    ''' Keeps the history newest first: an entry is removed from the end only when more than ten
    ''' exist, so ten entries grow to eleven, and from eleven one is removed before the insert,
    ''' staying at eleven.
    ''' </summary>
    Private Sub AddCommand2History(parameter As Object)

        Dim appSpace As ApplicationSpace = Infrastructure.AppSpaces.Item(m_AppSpace.Id)
        Dim history = appSpace.CommandHistory

        If (history.Count > 10) Then history.RemoveAt(history.Count - 1)

        history.Insert(0, New KeyValuePair(Of String, Object)(Name, parameter))

    End Sub

#End Region

End Class
