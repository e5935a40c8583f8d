Imports ISH.XMLStructure

''' <summary>
''' One application space (row of APPSPACES): its layout, shell template, commands, object types,
''' type groups and assign types, with the container and security provider it runs with. Built by
''' InfrastructureContainer for each space the user may open.
''' </summary>
Public Class ApplicationSpace

    ''' <summary>
    ''' Raised when element data changed, so the loader can publish it to the drawings.
    ''' </summary>
    Public Shared Event UpdateDrawingData As EventHandler
    ''' <summary>
    ''' Raised to have the host open a drawing.
    ''' </summary>
    Public Shared Event OpenDrawing As EventHandler(Of OpenDrawingEventArgs)
    ''' <summary>
    ''' Raised to step to the next or previous drawing element of a Gewerk.
    ''' </summary>
    Public Shared Event SelectNextPrevGraphicElement As EventHandler(Of SelectNextPrevGraphicElementEventArgs)

    Public Shared Sub OnUpdateDrawingData(sender As Object, e As EventArgs)
        RaiseEvent UpdateDrawingData(sender, e)
    End Sub

    Public Shared Sub OnOpenDrawing(sender As Object, e As OpenDrawingEventArgs)
        RaiseEvent OpenDrawing(sender, e)
    End Sub

    Public Shared Sub OnSelectNextPrevGraphicElement(sender As Object, e As SelectNextPrevGraphicElementEventArgs)
        RaiseEvent SelectNextPrevGraphicElement(sender, e)
    End Sub

    Private m_Id As Guid
    Private m_Name As String
    Private m_TabName As String
    Private m_Comment As String
    Private m_Content As String
    Private m_DocumentRootFolder As String
    Private m_Image As TORRANORImageAssign
    Private m_HelpLink As String
    Private m_IsGlobal As Boolean
    Private m_TemplateTypeName As String

    Private m_InfrastructureContainer As InfrastructureContainer
    Private m_Commands As New Dictionary(Of String, UICommand)
    Private m_ObjectTypes As New Dictionary(Of Guid, ObjectType)
    Private m_Groups As New Dictionary(Of Guid, ObjectTypeGroup)
    Private m_RootGroups As New Dictionary(Of Guid, ObjectTypeGroup)
    Private m_AssignTypes As New Dictionary(Of Guid, AssignType)
    Private m_CommandHistory As New List(Of KeyValuePair(Of String, Object))
    Private m_EntryClipboard As New ObjectModel.ObservableCollection(Of PIDXEntry)

    Public Sub New(Id As Guid, Name As String, TabName As String, Comment As String, Content As String, DocumentRootFolder As String,
                   Image As TORRANORImageAssign, HelpLink As String, IsGlobal As Boolean, TemplateType As String)
        m_Id = Id
        m_Name = Name
        m_TabName = TabName
        m_Comment = Comment
        m_Content = Content
        m_DocumentRootFolder = DocumentRootFolder
        m_Image = Image
        m_HelpLink = HelpLink
        m_IsGlobal = IsGlobal
        m_TemplateTypeName = TemplateType
    End Sub

#Region "Properties"

    Public ReadOnly Property Id As Guid
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property TabName As String
        Get
            Return m_TabName
        End Get
    End Property

    Public ReadOnly Property Comment As String
        Get
            Return m_Comment
        End Get
    End Property

    ''' <summary>
    ''' The layout XAML of the space.
    ''' </summary>
    Public ReadOnly Property Content As String
        Get
            Return m_Content
        End Get
    End Property

    Public ReadOnly Property DocumentRootFolder As String
        Get
            Return m_DocumentRootFolder
        End Get
    End Property

    Public ReadOnly Property HelpLink As String
        Get
            Return m_HelpLink
        End Get
    End Property

    Public ReadOnly Property IsGlobal As Boolean
        Get
            Return m_IsGlobal
        End Get
    End Property

    ''' <summary>
    ''' The space's icon (image assignment APPSPACE_ICO), or Nothing.
    ''' </summary>
    Public ReadOnly Property Image As TORRANORImageAssign
        Get
            Return m_Image
        End Get
    End Property

    ''' <summary>
    ''' The shell view type that the bootstrapper registers for IAppSpaceView: AppSpaceTemplate
    ''' for an empty type name, else the named type of this assembly, ignoring case.
    ''' </summary>
    Public ReadOnly Property TemplateType As Type
        Get
            If m_TemplateTypeName = String.Empty Then Return GetType(AppSpaceTemplate)
            Return Type.GetType(m_TemplateTypeName, True, True)
        End Get
    End Property

    ''' <summary>
    ''' Name of the layout's root control: the id without dashes, prefixed so that it is a valid
    ''' XAML name.
    ''' </summary>
    Public ReadOnly Property ComponentName As String
        Get
            Return "AppSpace_" & m_Id.ToString("N")
        End Get
    End Property

    ''' <summary>
    ''' True while the space is shown in a tab.
    ''' </summary>
    Public Property IsLoaded As Boolean

    Public Property UnityContainer As Unity.UnityContainer

    Public Property SecurityProvider As SecurityProvider

    Public Property DataProvider As TORRANORDataProvider

    Public Property DefaultSortType As PIDXEntrySortTypeEnum?

    ''' <summary>
    ''' The symbol representation chosen for the drawings.
    ''' </summary>
    Public Property RepresentationId As Guid

    Public ReadOnly Property InfrastructureContainer As InfrastructureContainer
        Get
            Return m_InfrastructureContainer
        End Get
    End Property

    Public ReadOnly Property ObjectTypes As Dictionary(Of Guid, ObjectType)
        Get
            Return m_ObjectTypes
        End Get
    End Property

    Public ReadOnly Property Groups As Dictionary(Of Guid, ObjectTypeGroup)
        Get
            Return m_Groups
        End Get
    End Property

    ''' <summary>
    ''' The groups without a parent in this space.
    ''' </summary>
    Public ReadOnly Property RootGroups As Dictionary(Of Guid, ObjectTypeGroup)
        Get
            Return m_RootGroups
        End Get
    End Property

    Public ReadOnly Property AssignTypes As Dictionary(Of Guid, AssignType)
        Get
            Return m_AssignTypes
        End Get
    End Property

    ''' <summary>
    ''' Executed commands with their parameters, newest first (see UICommand.Execute).
    ''' </summary>
    Public ReadOnly Property CommandHistory As List(Of KeyValuePair(Of String, Object))
        Get
            Return m_CommandHistory
        End Get
    End Property

    ''' <summary>
    ''' Elements dropped on the selection panel, shared by the space's views.
    ''' </summary>
    Public ReadOnly Property EntryClipboard As ObjectModel.ObservableCollection(Of PIDXEntry)
        Get
            Return m_EntryClipboard
        End Get
    End Property

#End Region

#Region "Initialize"

    ''' <summary>
    ''' Creates the space's commands from the container's command rows and loads its type groups,
    ''' object types and assign types.
    ''' </summary>
    Public Sub Initialize(ds As ISHDataSource, infrastructureContainer As InfrastructureContainer)
        m_InfrastructureContainer = infrastructureContainer

        m_Commands.Clear()
        For Each row As DataRow In infrastructureContainer.Commands.Values
            m_Commands(row("NAME").ToString) = New UICommand(CInt(row("ID")), row("NAME").ToString, row("TEXT").ToString, row("TOOLTIP").ToString, Me)
        Next

        UpdateGroups(ds)
        UpdateTypes(ds)

        m_AssignTypes.Clear()
        For Each row As DataRow In DataElements.SelectAssignTypes(ds, m_Id).Rows
            m_AssignTypes(CType(row("ID"), Guid)) = AssignType.FromRow(row)
        Next
    End Sub

    ''' <summary>
    ''' Reloads the type groups of the space and links parents, children and root groups. A
    ''' group whose parent is not in this space counts as a root group.
    ''' </summary>
    Public Sub UpdateGroups(ds As ISHDataSource)
        m_Groups.Clear()
        m_RootGroups.Clear()
        For Each kvp In DataTypeGroups.SelectObjectTypeGroups(ds, m_Id)
            m_Groups.Add(kvp.Key, kvp.Value)
        Next
        For Each group In m_Groups.Values
            If group.RefGroupId.HasValue AndAlso m_Groups.ContainsKey(group.RefGroupId.Value) Then
                group.Parent = m_Groups(group.RefGroupId.Value)
                group.Parent.ChildGroups.Add(group.Id, group)
            Else
                m_RootGroups.Add(group.Id, group)
            End If
        Next
        AssignTypesToGroups()
    End Sub

    ''' <summary>
    ''' Reloads the object types of the space, their fields read through the field cache.
    ''' </summary>
    Public Sub UpdateTypes(ds As ISHDataSource)
        DataTypes.CacheCreate_ObjectTypeFields(ds, m_Id)
        Try
            m_ObjectTypes.Clear()
            For Each row As DataRow In DataTypes.SelectObjectTypes(ds, m_Id).Rows
                Dim typeUid As Guid = CType(row("TYPE_UID"), Guid)
                ' The join with TYPE_EDITS can return a type more than once; the first row counts.
                If Not m_ObjectTypes.ContainsKey(typeUid) Then
                    m_ObjectTypes.Add(typeUid, ObjectType.FromRow(ds, m_InfrastructureContainer, row))
                End If
            Next
        Finally
            DataTypes.CacheClear_ObjectTypeFields()
        End Try
        AssignTypesToGroups()
    End Sub

    Private Sub AssignTypesToGroups()
        For Each group In m_Groups.Values
            group.Types.Clear()
        Next
        For Each ot In m_ObjectTypes.Values
            If ot.GroupId.HasValue AndAlso m_Groups.ContainsKey(ot.GroupId.Value) Then
                m_Groups(ot.GroupId.Value).Types.Add(ot.TypeId, ot)
            End If
        Next
    End Sub

#End Region

#Region "Commands"

    ''' <summary>
    ''' The command of that name, or Nothing.
    ''' </summary>
    Public Function GetCommand(name As String) As UICommand
        If name IsNot Nothing AndAlso m_Commands.ContainsKey(name) Then
            Return m_Commands(name)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' False for an unknown command; otherwise the command's CanExecute (rights and vetoes).
    ''' </summary>
    Public Function CanCommandExecute(commandName As String, parameter As Object) As Boolean
        Dim cmd As UICommand = GetCommand(commandName)
        Return cmd IsNot Nothing AndAlso cmd.CanExecute(parameter)
    End Function

    Public Function CanCommandExecute(commandId As Integer, parameter As Object) As Boolean
        Dim cmd As UICommand = m_Commands.Values.FirstOrDefault(Function(c) c.Id = commandId)
        Return cmd IsNot Nothing AndAlso cmd.CanExecute(parameter)
    End Function

    ''' <summary>
    ''' Stores a module's command in COMMAND (or updates its texts) and gives the space a
    ''' UICommand for it, unless the space has one already.
    ''' </summary>
    Public Function InsertAndRegisterCommand(ds As ISHDataSource, name As String, text As String, toolTip As String) As UICommand
        Dim id As Integer = DataCommands.InsertCommand(ds, m_InfrastructureContainer, name, text, toolTip)
        If Not m_Commands.ContainsKey(name) Then
            m_Commands.Add(name, New UICommand(id, name, text, toolTip, Me))
        End If
        Return m_Commands(name)
    End Function

    ''' <summary>
    ''' The parameter of the newest history entry of one of the named commands, or Nothing.
    ''' </summary>
    Public Function GetLastCommandParameterFromHistory(ParamArray commandNames As String()) As Object
        For Each entry In m_CommandHistory
            If commandNames.Contains(entry.Key) Then
                Return entry.Value
            End If
        Next
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' The id of the assign type with that name, or Guid.Empty.
    ''' </summary>
    Public Function GetAssignTypeId(name As String) As Guid
        For Each at In m_AssignTypes.Values
            If at.Name = name Then Return at.Id
        Next
        Return Guid.Empty
    End Function

End Class
