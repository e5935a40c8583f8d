' Shows the combined definition rows as a tree and maintains them from a dialog.
' QueryMTDefinitions loads the rows into a DataView, inserts a synthetic "(Allgemein)" TG row and
' hangs every top-level TY row under it, then builds RootNode from the ID/PARENTID columns.
' Selecting a node expands its ancestors and re-evaluates the selection-dependent commands, which
' are enabled only on TY or DEF rows. The new, edit, delete and assign actions open dialogs or
' call DBLayerWI, then ReloadTree rebuilds the tree, reapplies the maintains filter and reselects
' the previous node by ID. A separate report runs a fixed SQL query over all definitions and hands
' the result to an Excel export.
Option Explicit On
Imports ISH
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH.XMLStructure.Elements
Imports ISH.Wpf.Controls.TreeGrid
Imports TORRANOR.Framework.Core
Imports ISH.Wpf.Controls
Imports TORRANOR.Module.[Shared]
Imports System.Collections.Generic


''' <summary>
''' Relies on the inherited m_ds, m_AppSpace and m_Container for database access, object-type
''' lookups and dialog creation.
''' </summary>
Public Class MTDefinitionsTreeViewModel
    Inherits TORRANOR.Framework.Core.DialogViewModel

#Region " Private Data "
    ''' <summary>
    ''' Holds the synthetic root row plus the loaded rows, and is the source RootNode is built from,
    ''' so edits to it must be followed by a rebuild.
    ''' </summary>
    Private m_Definitions As System.Data.DataView
    Private m_RootNode As HierachicalDataViewTreeNode
    Private m_SelectedNode As HierachicalDataViewTreeNode
    ''' <summary>
    ''' Kept so ReloadTree can reapply the same filter to the freshly built nodes.
    ''' </summary>
    Private m_FilterOnlyElementsWithMaintains As Boolean

    Private m_CommandNewMT As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
    Private m_CommandEditMT As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
    Private m_CommandDeleteMT As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
    Private m_CommandClose As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Private m_CommandAssignDefinition As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    Private m_CommandJoinDefinitions As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
    Private m_CommandPrintWartungsdef As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
    ''' <summary>
    ''' Holds the commands whose CanExecute depends on the selection, so
    ''' CommandsRaiseCanExecuteChanged can refresh them together.
    ''' </summary>
    Private m_Commands As List(Of Object)

    ''' <summary>
    ''' Both icons are created on first use in OnGetNodeIcon and then shared by every node of that
    ''' kind.
    ''' </summary>
    Private m_OTypeGroupIcon As System.Windows.Media.Imaging.BitmapImage
    Private m_MTDefIcon As System.Windows.Media.Imaging.BitmapImage

#End Region

#Region " Public Interface "
    Public Property MTDefinitions As DataView
        Get
            Return m_Definitions
        End Get
        Set(ByVal value As DataView)
            m_Definitions = value
            OnPropertyChanged("MTDefinitions")
        End Set
    End Property

    Public Property RootNode As HierachicalDataViewTreeNode
        Get
            Return m_RootNode
        End Get
        Set(ByVal value As HierachicalDataViewTreeNode)
            m_RootNode = value
            OnPropertyChanged("RootNode")
        End Set
    End Property

    Public Property SelectedNode As HierachicalDataViewTreeNode
        Get
            Return m_SelectedNode
        End Get
        Set(value As HierachicalDataViewTreeNode)
            m_SelectedNode = value
            ' The field is set before the ancestors are expanded and the commands refreshed, so
            ' the CanExecute methods already read the new selection.
            SetRootNodesExpanded(m_SelectedNode)
            OnPropertyChanged("SelectedNode")
            CommandsRaiseCanExecuteChanged()
        End Set
    End Property

    ''' <summary>
    ''' Walks up through the parents and expands each one, so a node selected deep in the tree
    ''' becomes visible. The selected node itself is left unexpanded, and recursion stops at the
    ''' node that has no parent.
    ''' </summary>
    Private Sub SetRootNodesExpanded(node As HierachicalDataViewTreeNode)
        If node Is Nothing OrElse node.Parent Is Nothing Then
            Return
        End If
        CType(node.Parent, TreeNode).IsExpanded = True
        SetRootNodesExpanded(node.Parent)
    End Sub

    Public Property FilterOnlyElementsWithMaintains As Boolean
        Get
            Return m_FilterOnlyElementsWithMaintains
        End Get
        Set(ByVal value As Boolean)
            m_FilterOnlyElementsWithMaintains = value
            OnPropertyChanged("FilterOnlyElementsWithMaintains")
            ' Runs over the current RootNode, so the constructor must have built the tree before
            ' the view binds this setter.
            FilterTreeNodesWithMaintains(RootNode, FilterOnlyElementsWithMaintains)
        End Set
    End Property

    Public ReadOnly Property CommandNewMT As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandNewMT
        End Get
    End Property

    Public ReadOnly Property CommandEditMT As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandEditMT
        End Get
    End Property

    Public ReadOnly Property CommandDeleteMT As Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandDeleteMT
        End Get
    End Property

    Public ReadOnly Property CommandClose As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandClose
        End Get
    End Property

    Public ReadOnly Property CommandAssignDefinition As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandAssignDefinition
        End Get
    End Property
    Public ReadOnly Property CommandPrintWartungsdef As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandPrintWartungsdef
        End Get
    End Property
#End Region

#Region " Constructors "
    Public Sub New(ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator,
                   ByVal appSpace As ApplicationSpace,
                   ByVal container As Unity.IUnityContainer,
                   ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' Each CanExecute method reads m_SelectedNode, so the SelectedNode setter must raise
        ' CanExecuteChanged on these for the buttons to follow the selection.
        m_CommandNewMT = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)(AddressOf OnNewMT, AddressOf OnCanNewMT)
        m_CommandEditMT = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)(AddressOf OnEditMT, AddressOf OnCanEditMT)
        m_CommandDeleteMT = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)(AddressOf OnDeleteMT, AddressOf OnCanDeleteMT)
        m_CommandClose = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnClose)
        m_CommandAssignDefinition = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAssignDefinition, AddressOf OnCanAssignDefinition)
        ' Has no CanExecute and is not added to m_Commands, so the report is always available,
        ' regardless of the selection.
        m_CommandPrintWartungsdef = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(Sub() PrintWartungsdef())

        ' Must be filled before anything sets SelectedNode, because that setter iterates this
        ' list.
        m_Commands = New List(Of Object)()
        AddCommandsToList(
            m_CommandNewMT,
            m_CommandEditMT,
            m_CommandDeleteMT,
            m_CommandAssignDefinition
            )

        ' Builds RootNode at construction, so the tree and the filter setter have nodes to work on
        ' from the start.
        QueryMTDefinitions()
    End Sub
#End Region

#Region " Protected Methods "
    ''' <summary>
    ''' Reacts to the framework's object view and edit commands by resolving the element with that
    ''' GUID into m_SelectedElement. Any exception, including a parameter of another type, is caught
    ''' and dropped.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(ByVal e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        Try
            LogHandler.LogDebug(GetType(MTDefinitionsTreeViewModel), "CommandExecuted: " & e.Command.Name)
            Select Case e.Command.Name
                Case "TORRANOR_Object_View",
                     "TORRANOR_Object_Edit"
                    Dim elementGuid As String = CType(e.Param, SingleEntryCommandParameter).GUID
                    m_SelectedElement = DataElements.SelectElement(m_ds, elementGuid, "")
            End Select

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " Private Methods "
    Private Sub QueryMTDefinitions()
        ' Each call replaces the whole view with a fresh query result, so earlier row edits and
        ' the old synthetic row are discarded.
        MTDefinitions = DBLayerWI.SelectCombinedMTDefList(m_ds, m_AppSpace).DefaultView

        Dim id As String   ' new parent of the one that was the root.
        Dim newRow As DataRow  ' the extra row, which shall become to the root node.

        ' A new Guid is made on every query, so the synthetic root has a different ID after each
        ' reload and cannot be reselected by ReloadTree.
        id = Guid.NewGuid.ToString()
        newRow = MTDefinitions.Table.NewRow
        newRow("IconType") = "TG"
        newRow("ID") = id
        newRow("NAME") = "(Allgemein)"
        ' Inserted at position 0 so the synthetic group comes first in the table the tree is built
        ' from.
        MTDefinitions.Table.Rows.InsertAt(newRow, 0)
        For Each row As DataRowView In MTDefinitions
            ' Only TY rows with an empty PARENT_DEF_UID are moved under the synthetic group. All
            ' other rows keep the parent they have from the query. "ParentId" resolves to the same
            ' column as "PARENTID" because DataTable column lookup falls back to case-insensitive
            ' matching.
            If row("IconType") = "TY" AndAlso row("PARENT_DEF_UID").ToString = String.Empty Then
                row("ParentId") = id
            End If
        Next

        ' Nodes are keyed by ID and linked by PARENTID and NAME is shown, with OnGetNodeIcon
        ' supplying each node's icon.
        RootNode = New HierachicalDataViewTreeNode(MTDefinitions, "ID", "PARENTID", "NAME", String.Empty, AddressOf OnGetNodeIcon)

    End Sub

    ''' <summary>
    ''' Returns whether the subtree holds a TY node with children and, when filtering, hides every
    ''' node without one. For example, with filtering on, a group over a TY with 3 children and a TY
    ''' with none keeps the first TY visible, hides the second and stays visible itself because one
    ''' child returned True.
    ''' </summary>
    Private Function FilterTreeNodesWithMaintains(ByVal node As HierachicalDataViewTreeNode, ByVal filterOnlyElementsWithMaintains As Boolean) As Boolean
        Dim hasMaintains As Boolean = False

        ' The root may have no row, so the TY test is guarded and the root falls through to the
        ' child loop.
        If node.Row IsNot Nothing Then
            If node.Row("IconType") = "TY" Then
                ' Recursion stops at a TY node: its children count as its maintains and are never
                ' filtered. With the filter off this yields False, which unhides the node again.
                node.IsHidden = (filterOnlyElementsWithMaintains = True And node.Children.Count = 0)
                Return node.Children.Count > 0
            End If
        End If

        For Each child As HierachicalDataViewTreeNode In node.Children
            ' Or, not OrElse, so every child is still visited and gets its IsHidden set after one
            ' has already returned True.
            hasMaintains = hasMaintains Or FilterTreeNodesWithMaintains(child, filterOnlyElementsWithMaintains)
        Next

        ' A non-TY node is hidden only when filtering and no descendant TY has children. Otherwise
        ' it is explicitly shown, which undoes an earlier filter.
        If (filterOnlyElementsWithMaintains = True AndAlso hasMaintains = False) Then
            node.IsHidden = Not hasMaintains
        Else
            node.IsHidden = False
        End If
        Return hasMaintains
    End Function

    ''' <summary>
    ''' Chooses the icon from the row's IconType. A type not listed here leaves e.Icon unset.
    ''' </summary>
    Private Sub OnGetNodeIcon(ByVal sender As Object, ByVal e As ISH.Wpf.Controls.TreeGrid.GetNodeIconEventArgs)
        Select Case e.Node.Row("IconType").ToString
            Case "TG"  ' Gruppe
                If Me.m_OTypeGroupIcon Is Nothing Then
                    Me.m_OTypeGroupIcon = New System.Windows.Media.Imaging.BitmapImage
                    ' BeginInit and EndInit bracket the UriSource assignment so the BitmapImage
                    ' loads from the pack URI once both are set.
                    Me.m_OTypeGroupIcon.BeginInit()
                    Me.m_OTypeGroupIcon.UriSource = New System.Uri("pack://application:,,,/TORRANOR.Module.WI;component/Resources/Folder16.png")
                    Me.m_OTypeGroupIcon.EndInit()
                End If
                e.Icon = Me.m_OTypeGroupIcon

            Case "TY"  ' ObjectType
                Dim obType As TORRANOR.Framework.Core.ObjectType
                ' A TY row's ID is the object type's Guid, and it is parsed here to look the type
                ' up in the application space.
                Dim objId As New Guid(e.Node.Row("ID").ToString)

                ' An unknown type, or one without an image, leaves the node without an icon
                ' instead of failing.
                obType = If(m_AppSpace.ObjectTypes.ContainsKey(objId), m_AppSpace.ObjectTypes(objId), Nothing)
                If obType IsNot Nothing Then
                    If obType.Image IsNot Nothing Then
                        e.Icon = obType.Image.Image.Image
                    End If
                End If


            Case "DEF"
                If Me.m_MTDefIcon Is Nothing Then
                    Me.m_MTDefIcon = New System.Windows.Media.Imaging.BitmapImage
                    Me.m_MTDefIcon.BeginInit()
                    Me.m_MTDefIcon.UriSource = New System.Uri("pack://application:,,,/TORRANOR.Module.WI;component/Resources/Task16.png")
                    Me.m_MTDefIcon.EndInit()
                End If
                e.Icon = Me.m_MTDefIcon

        End Select
    End Sub

#Region "Neue Wartungsdefinition"
    ''' <summary>
    ''' Creating a definition needs an object type to attach to, so only TY nodes enable it.
    ''' </summary>
    Public Function OnCanNewMT(ByVal param As String) As Boolean
        If m_SelectedNode IsNot Nothing AndAlso m_SelectedNode("IconType") = "TY" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub OnNewMT(ByVal param As String)
        Try
            Dim dia As FDialog = FDialog.CreateDialog(Of MTEdit, MTEditViewModel)("Wartung erstellen...", m_Container, True)
            Dim vm = CType(dia.UIPart.ViewModel, MTEditViewModel)
            vm.IsGlobal = True
            ' The selected TY row's ID is the type the new definition is created for.
            vm.TypeUid = m_SelectedNode("ID")
            vm.EnableEditReferences = False
            Dim defaultSetting As String = DataSettings.SelectSetting(m_ds, "WI", "DEFAULT_CONTINUE_ON_EXCEEDED", m_AppSpace.Id)
            ' Any setting value other than "true", in any casing, turns ContinueOnExceeded off by
            ' default.
            vm.ContinueOnExceeded = (defaultSetting.ToLower = "true")

            ' The tree is rebuilt only when the dialog returns True. A cancelled dialog leaves it
            ' untouched.
            If dia.ShowDialog Then ReloadTree()
        Catch ex As Exception
            LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Erstellen einer Wartungsdefinition.", ex)
        End Try
    End Sub
#End Region

#Region "Wartungsdefinition bearbeiten"
    Public Function OnCanEditMT(ByVal param As String) As Boolean
        ' Edit and delete both work on a single definition row, so they require a DEF node.
        If m_SelectedNode IsNot Nothing AndAlso m_SelectedNode("IconType") = "DEF" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub OnEditMT(ByVal param As String)
        Try
            ' Existing instances do not block editing. They only trigger a warning, and answering
            ' No leaves the definition unchanged.
            If DBLayerWI.HasDefinitionInstances(m_ds, m_SelectedNode("DEF_UID")) = True Then
                Dim ret As Integer = MsgBox("Achtung, diese Wartungsdefinition hat bereits aktive Wartungen." & vbCrLf &
                                            "Bitte prüfen Sie, ob Änderungen an der Definition zulässig sind!" & vbCrLf & vbCrLf &
                                            "Wollen Sie diese Definition wirklich ändern?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, m_AppSpace.Name)
                If ret = MsgBoxResult.No Then
                    Return
                End If
            End If

            Dim dia As FDialog = FDialog.CreateDialog(Of MTEdit, MTEditViewModel)("Wartung bearbeiten...", m_Container, True)
            Dim vm = CType(dia.UIPart.ViewModel, MTEditViewModel)
            vm.IsGlobal = True
            ' The dialog is opened on the row's ASSIGN_UID, so it works on this assignment rather
            ' than being looked up by DEF_UID.
            vm.MTAssignId = m_SelectedNode("ASSIGN_UID")
            vm.EnableEditReferences = False

            If dia.ShowDialog Then ReloadTree()
        Catch ex As Exception
            LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Bearbeiten einer Wartungsdefinition.", ex)
        End Try

    End Sub
#End Region

#Region "Wartungsdefinition löschen"
    Public Function OnCanDeleteMT(ByVal param As String) As Boolean
        If m_SelectedNode IsNot Nothing AndAlso m_SelectedNode("IconType") = "DEF" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub OnDeleteMT(ByVal param As String)

        Try
            ' A definition with instances is never deleted. The user is only told to set an
            ' end-of-validity date instead.
            If DBLayerWI.HasDefinitionInstances(m_ds, m_SelectedNode("DEF_UID")) = True Then
                MsgBox("Achtung, diese Wartungsdefinition hat noch aktive, oder historische Wartungen." & vbCrLf &
                       "Diese Definition kann nicht mehr gelöscht werden." & vbCrLf & vbCrLf &
                       "Um diese Definition nicht mehr verfügbar zu machen, setzten Sie bitte ein Gültigkeits Endedatum.",
                       MsgBoxStyle.Information, m_AppSpace.Name)
            Else
                Dim ret As Integer = MsgBox("Wollen Sie diese Wartungsdefinition wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, m_AppSpace.Name)
                If ret = MsgBoxResult.Yes Then
                    ' The assignment is removed first so that the following HasDefinitionAssigns
                    ' check no longer counts it.
                    DBLayerWI.DeleteAssign(m_ds, m_SelectedNode("ASSIGN_UID"))
                    ' The definition itself is deleted only when no other assignment still uses
                    ' it, so a definition shared by other types survives.
                    If DBLayerWI.HasDefinitionAssigns(m_ds, m_SelectedNode("DEF_UID")) = False Then
                        DBLayerWI.DeleteMaintainDefinition(m_ds, m_SelectedNode("DEF_UID"))
                    End If
                    ' After the reload the deleted row's ID is no longer in the tree, so
                    ' ReloadTree selects nothing new.
                    ReloadTree()
                    MsgBox("Wartungsdefinition wurde erfolgreich gelöscht.", MsgBoxStyle.Information, m_AppSpace.Name)
                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Löschen einer Wartungsdefinition.", ex)
        End Try

    End Sub
#End Region

#Region "Zuweisen"
    Public Function OnCanAssignDefinition(ByVal param As Object) As Boolean
        If m_SelectedNode IsNot Nothing AndAlso m_SelectedNode("IconType") = "TY" Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub OnAssignDefinition(param As Object)
        Try
            Dim dia As FDialog = FDialog.CreateDialog(Of MTAssignDefinitionToType, MTAssignDefinitionToTypeViewModel)("Definition zuweisen...", m_Container, True)
            ' The TY node's Id is parsed as the Guid of the type the chosen definition will be
            ' assigned to.
            CType(dia.UIPart.ViewModel, MTAssignDefinitionToTypeViewModel).TypeUid = New Guid(SelectedNode.Id)
            If dia.ShowDialog Then ReloadTree()
        Catch ex As Exception
            LogHandler.ShowError(GetType(MTDefinitionsTree), "Fehler beim zuweisen der Definition.", ex)
        End Try
    End Sub
#End Region

    Public Sub OnClose(ByVal param As Object)
        ' The close flags are set before the OK event is raised so the base dialog handling sees a
        ' positive result.
        m_CloseOnOK = True
        m_DialogResult = True
        MyBase.RaiseOKEvent(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Exports every definition assignment, independent of the tree's selection and filter, by
    ''' running one fixed query and passing the table to ExcelExport.
    ''' </summary>
    Public Sub PrintWartungsdef()
        Try
            Dim strBuildQuery As String = ""

            strBuildQuery += "select " & vbCrLf
            strBuildQuery += "def.[DEF_UID],def.[PARENT_DEF_UID],def.[IS_GROUP],def.[IS_GLOBAL],def.[DEF_TYPE_ID]" & vbCrLf
            strBuildQuery += ",def.[NAME],def.[DESCRIPTION],def.[COMMENT],def.[NUMBER],def.[GRUNDLAGE_ID],def.[INTERVALL]" & vbCrLf
            strBuildQuery += ",def.[INTERVALL_TYPE_ID], " & vbCrLf
            ' SQL Server style 102 renders the dates as yyyy.mm.dd text, so the export carries
            ' strings instead of date values.
            strBuildQuery += "convert(nvarchar(200), def.[GUELT_VON],102) as [GUELT_VON]," & vbCrLf
            strBuildQuery += "convert(nvarchar(200), def.[GUELT_BIS],102) as [GUELT_BIS]," & vbCrLf
            strBuildQuery += "def.[GUELT_BEM],def.[OLD_DEF_ID]" & vbCrLf
            strBuildQuery += ",def.[OLD_ASG_ID],def.[CRUID]," & vbCrLf
            strBuildQuery += "convert(nvarchar(200),def.[CRDAT],102) as [CRDAT],def.[CHUID],convert(nvarchar(200),def.[CHDAT],102) as [CHDAT]," & vbCrLf
            strBuildQuery += "def.[CATEGORY],def.[CATALOG_ID]" & vbCrLf
            strBuildQuery += ",def.[CHOICE_TYPE],def.[CHOICE_TYPE_DESC],def.[ALLOC_TIME],def.[ALLOC_TIME_UNIT],def.[USERDEFINED_ACTION]" & vbCrLf
            strBuildQuery += ",def.[MTTYPE_ID],def.[MTTYPE_TYPENAME],def.[MTGRUNDLAGE_ID],def.[MTGRUNDLAGE_Name],def.[ITYPE_INTERVALLNAME]" & vbCrLf
            strBuildQuery += ",def.[ITYPE_ID],def.[ITYPE_CONFIG],def.[ITYPE_DATEPART],def.[ITYPE_TIMESPAN],def.[ASSIGN_UID],def.[PIDX_UID],def.[TYPE_UID]," & vbCrLf
            strBuildQuery += "p.NAME PIDX_NAME," & vbCrLf
            ' Adds the element's full hierarchical name, built with "|" as separator, next to its
            ' plain name.
            strBuildQuery += "ish_torranor.GetFullElementName(p.HID,'|',0) PIDX_FULLNAME," & vbCrLf
            strBuildQuery += "t.NAME as [TYPE_NAME]," & vbCrLf
            strBuildQuery += "tg1.NAME GRUPPE_NAME," & vbCrLf
            strBuildQuery += "tg2.NAME GRUPPE_NAME2" & vbCrLf
            strBuildQuery += "from ish_torranor.MT_DEF_ASSIGN_LIST def" & vbCrLf
            strBuildQuery += "left join ish_torranor.PIDX p on def.PIDX_UID = p.UID" & vbCrLf
            strBuildQuery += "left join ish_torranor.TYPES t on def.TYPE_UID = t.TYPE_UID" & vbCrLf
            strBuildQuery += "left join ish_torranor.TYPE_GROUPS tg1 on t.GROUP_UID = tg1.GROUP_UID" & vbCrLf
            ' TYPE_GROUPS is joined twice to get both the type's group and the group that one
            ' refers to. Left joins keep definitions that lack an element, type or group.
            strBuildQuery += "left join ish_torranor.TYPE_GROUPS tg2 on tg1.REF_GROUP_UID = tg2.GROUP_UID" & vbCrLf

            ' Errors from the query or the export land in the catch below, which shows the message
            ' instead of rethrowing.
            Dim dt As DataTable = m_ds.RunQuery(strBuildQuery)
            Dim oExport As ISH.BLL.DatenExport.ExcelExport
            oExport = New ISH.BLL.DatenExport.ExcelExport(dt)
            oExport.ExportData()

        Catch ex As Exception
            LogHandler.ShowError(GetType(MTDefinitionsTreeViewModel), "Fehler beim Bericht(Wartungsdefinitionen) " & vbCrLf & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region " Command Management "

    ''' <summary>
    ''' The commands are stored as Object, so later calls on them are late-bound.
    ''' </summary>
    Private Sub AddCommandsToList(ByVal ParamArray commands As Object())
        For Each cmd As Object In commands
            m_Commands.Add(cmd)
        Next
    End Sub

    Private Sub CommandsRaiseCanExecuteChanged()
        Try
            For Each c As Object In m_Commands
                ' Late-bound call that works because every entry added in the constructor is a
                ' DelegateCommand. A failure is shown to the user instead of being thrown.
                c.RaiseCanExecuteChanged()
            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(MTDefinitionsTreeViewModel), "Fehler beim prüfen der Ausführbarkeit von Kommandos.", ex)
        End Try
    End Sub

#End Region

    Private Sub ReloadTree()
        ' The ID is captured first because QueryMTDefinitions replaces every node, including the
        ' one m_SelectedNode points to. A selection is required here, which the callers'
        ' CanExecute checks guarantee.
        Dim nodeId As String = m_SelectedNode("ID").ToString
        QueryMTDefinitions()
        ' The rebuilt nodes are filtered again so the checkbox state still applies after the
        ' reload.
        FilterTreeNodesWithMaintains(RootNode, m_FilterOnlyElementsWithMaintains)
        ' Reselection works only for IDs that survive the requery. A deleted row or the synthetic
        ' root, whose ID is regenerated, is not found.
        If RootNode.NodesDict.ContainsKey(nodeId) Then
            RootNode.NodesDict(nodeId).IsSelected = True
            ' Going through the property expands the ancestors and refreshes the command states
            ' for the new node object.
            SelectedNode = RootNode.NodesDict(nodeId)
            SelectedNode.IsExpanded = True
            ' A notification with no matching property, which the view can use to scroll the
            ' reselected node into sight.
            OnPropertyChanged("SELECTEDNODE_SCROLLINTO")
        End If
    End Sub

End Class
