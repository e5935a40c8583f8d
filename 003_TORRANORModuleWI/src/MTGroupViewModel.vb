' Dialog view model that creates or edits a maintenance group, which is stored as a maintenance
' definition. Setting MTAssignId loads that assignment's definition, fills in its name,
' description and comment, and switches to edit mode. Without an assignment id, OK inserts a new
' definition and an assignment that links it to TypeUid. OK requires a name; it then sets the
' close flag and the dialog result and raises the OK event, while Abort only raises the cancel
' event.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events

Public Class MTGroupViewModel
    Inherits DialogViewModel

    ''' <summary>
    ''' Set only by FillValues; OnOK's edit branch uses it to re-read the definition.
    ''' </summary>
    Private m_DefUid As Guid = Guid.Empty
    Private m_MTAssignId As Guid = Guid.Empty
    Private m_TypeUid As Guid = Guid.Empty

    Public Property Name As String
    Public Property Description As String
    Public Property Comment As String

    ''' <summary>
    ''' Edit mode holds exactly when a non-empty assignment id has been set.
    ''' </summary>
    Public ReadOnly Property IsEditMode As Boolean
        Get
            Return Me.m_MTAssignId <> Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' True once TypeUid is non-empty; the value is passed to InsertMaintainDefinition when a new
    ''' group is created.
    ''' </summary>
    Public ReadOnly Property IsGlobal As Boolean
        Get
            Return Me.m_TypeUid <> Guid.Empty
        End Get
    End Property

    Public Property HID As String

    Public Property MTAssignId As Guid
        Get
            Return m_MTAssignId
        End Get
        Set(value As Guid)
            ' FillValues runs on every assignment, so MTAssignId must be set before the dialog
            ' shows its values.
            Me.m_MTAssignId = value
            FillValues()

            OnPropertyChanged("MTAssignId")
            OnPropertyChanged("IsEditMode")
        End Set
    End Property

    Public Property TypeUid As Guid
        Get
            Return m_TypeUid
        End Get
        Set(value As Guid)
            Me.m_TypeUid = value
        End Set
    End Property

    Public Property CommandOK As DelegateCommand(Of Object)
    Public Property CommandAbort As DelegateCommand(Of Object)

    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As Unity.IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        Me.CommandOK = New DelegateCommand(Of Object)(AddressOf OnOK)
        Me.CommandAbort = New DelegateCommand(Of Object)(AddressOf OnAbort)
    End Sub

    Private Sub FillValues()
        Dim DR As DataRow = DBLayerWI.SelectMaintainAssign(Me.m_ds, Me.m_MTAssignId)
        If DR IsNot Nothing Then
            Me.m_DefUid = DR("DEF_UID")

            Dim DEF As DataRow = DBLayerWI.SelectMaintainDefinition(Me.m_ds, Me.m_DefUid)
            Me.Name = DEF("NAME").ToString()
            Me.Description = DEF("DESCRIPTION").ToString()
            Me.Comment = DEF("COMMENT").ToString()
        End If
    End Sub

    Private Sub OnOK(param As Object)
        Dim Message = ""
        ' VB string equality treats Nothing as equal to String.Empty, so a name that was never
        ' entered is also rejected.
        If Me.Name = String.Empty Then
            Message &= "Bitte füllen Sie den Namen der Gruppe aus." & vbCrLf
        End If

        If Message = String.Empty Then
            If Me.IsEditMode Then
                ' The definition row is fetched again and updated with the dialog's three text
                ' fields.
                Dim DEF As DataRow = DBLayerWI.SelectMaintainDefinition(Me.m_ds, Me.m_DefUid)
                DEF("NAME") = Me.Name
                DEF("DESCRIPTION") = Me.Description
                DEF("COMMENT") = Me.Comment
                DBLayerWI.UpdateMaintainDefinition(Me.m_ds, DEF, Me.m_AppSpace.SecurityProvider.UID)
            Else
                ' Fields that a group does not use are passed as zero, an empty string or Nothing.
                ' The returned UID links the new definition to TypeUid.
                Dim DEF_UID As Guid = DBLayerWI.InsertMaintainDefinition(Me.m_ds, Nothing, True, Me.IsGlobal, Me.Name, Me.Description, Me.Comment, "", 0, "", 0, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Me.m_AppSpace.SecurityProvider.UID)
                DBLayerWI.InsertAssign(Me.m_ds, DEF_UID, Me.TypeUid, Nothing, Me.m_AppSpace.SecurityProvider.UID)
            End If
            ' The flag and the result are set before RaiseOKEvent, so handlers of that event
            ' already see them.
            Me.m_CloseOnOK = True
            Me.m_DialogResult = True
            RaiseOKEvent(Me, EventArgs.Empty)
        Else
            MsgBox(Message, MsgBoxStyle.Information, "Gruppe erstellen...")
        End If
    End Sub

    Private Sub OnAbort(param As Object)
        RaiseCancelEvent(Me, EventArgs.Empty)
    End Sub

End Class
