' Builds a tree-grid hierarchy of object type groups, object types and MT definitions. The root
' node starts from the application space's root groups. Each new node fills its own children as
' soon as it is constructed, so creating the root builds the whole tree at once, including one
' database query per object type. Every node keeps a reference to the root so it can reach the
' shared data source. The root's Filter hides all descendants.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH.Wpf.Controls
Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class MTDefinitionTreeNode
	Inherits TreeGrid.TreeNode


#Region "Private Members"
	''' <summary>
	''' Set by every constructor before ReloadChildren runs, because type nodes read DataSource from
	''' it when they load their definitions.
	''' </summary>
	Private m_RootNode As MTDefinitionTreeRootNode


	Private m_Text As String
	''' <summary>
	''' Each constructor sets exactly one of these three fields. That field decides the node's kind,
	''' its icon and how its children are loaded.
	''' </summary>
	Private m_OGroup As ObjectTypeGroup
	Private m_OType As ObjectType
	Private m_Def As MTDefinition


	''' <summary>
	''' Shared across all instances and created on first use, so each bitmap is decoded only once
	''' however many nodes show it.
	''' </summary>
	Private Shared m_ObjectTypeIcon As BitmapImage
	Private Shared m_MTTypeIcon As BitmapImage
#End Region


#Region "Public Properties"
	Public Overrides ReadOnly Property Text As Object
		Get
			Return Me.m_Text
		End Get
	End Property

	Public Overrides ReadOnly Property ShowIcon As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property Icon As Object
		Get
			' Icons are chosen in order: group, then the type's own image, then definition. A type
			' node whose Image is Nothing falls through every branch and returns Nothing.
			If m_OGroup IsNot Nothing Then
				If m_ObjectTypeIcon Is Nothing Then
					m_ObjectTypeIcon = New BitmapImage()
					m_ObjectTypeIcon.BeginInit()
					m_ObjectTypeIcon.UriSource = New Uri("pack://application:,,,/TORRANOR.Module.WI;component/Resources/Folder16.png")
					m_ObjectTypeIcon.EndInit()
				End If

				Return m_ObjectTypeIcon
			ElseIf m_OType IsNot Nothing AndAlso m_OType.Image IsNot Nothing Then
				Return m_OType.Image.Image.Image
			ElseIf m_Def IsNot Nothing Then
				If m_MTTypeIcon Is Nothing Then
					m_MTTypeIcon = New BitmapImage()
					m_MTTypeIcon.BeginInit()
					m_MTTypeIcon.UriSource = New Uri("pack://application:,,,/TORRANOR.Module.WI;component/Resources/Task16.png")
					m_MTTypeIcon.EndInit()
				End If

				Return m_MTTypeIcon
			End If

			Return Nothing
		End Get
	End Property

	Public ReadOnly Property ObjectType As ObjectType
		Get
			Return m_OType
		End Get
	End Property

	Public ReadOnly Property ObjectTypeGroup As ObjectTypeGroup
		Get
			Return m_OGroup
		End Get
	End Property

	Public ReadOnly Property MTDefinition As MTDefinition
		Get
			Return Me.m_Def
		End Get
	End Property
#End Region

#Region "Constructor"
	Public Sub New(ByVal element As ObjectTypeGroup, rootNode As MTDefinitionTreeRootNode)
		MyBase.New()

		Me.m_RootNode = rootNode
		Me.m_Text = element.Name
		Me.m_OGroup = element

		' Recursive: a group node builds its child group and type nodes here, and those build
		' their own children in turn.
		ReloadChildren()
	End Sub

	Public Sub New(ByVal element As ObjectType, rootNode As MTDefinitionTreeRootNode)
		MyBase.New()

		Me.m_Text = element.Name
		Me.m_OType = element
		Me.m_RootNode = rootNode

		ReloadChildren()
	End Sub

	Public Sub New(ByVal element As MTDefinition, rootNode As MTDefinitionTreeRootNode)
		MyBase.New()

		Me.m_Text = element.Name
		Me.m_Def = element
		Me.m_RootNode = rootNode

		ReloadChildren()
	End Sub
#End Region

	Public Sub ReloadChildren()

		' Dispatches on whichever field the constructor set. Calling it again discards the current
		' children and rebuilds them from the current data.
		If m_OGroup IsNot Nothing Then
			ReloadChildren(m_OGroup, m_RootNode)
			Return
		End If

		If m_OType IsNot Nothing Then
			ReloadChildren(m_OType, m_RootNode)
			Return
		End If

		If m_Def IsNot Nothing Then
			ReloadChildren(m_Def, m_RootNode)
			Return
		End If

	End Sub

	Private Sub ReloadChildren(element As Object, rootNode As MTDefinitionTreeRootNode)
		Me.Children.Clear()

		' An exact runtime type comparison, so an instance of a type derived from these classes
		' would match no branch.
		Dim eType As Type = element.GetType

		If eType = GetType(ObjectTypeGroup) Then
			Dim oType As ObjectType = Nothing


			' HasChilds is called late-bound on Object. Child groups are added only when it is
			' true, while types are always added, after the groups, and each set is sorted by
			' name.
			If element.HasChilds Then
				For Each oGroup As ObjectTypeGroup In m_OGroup.ChildGroups.Values.Select(Function(g) g).OrderBy(Function(g) g.Name)
					Me.Children.Add(New MTDefinitionTreeNode(oGroup, rootNode))
				Next
			End If


			For Each oType In m_OGroup.Types.Values.Select(Function(t) t).OrderBy(Function(t) t.Name)
				Me.Children.Add(New MTDefinitionTreeNode(oType, rootNode))
			Next


			Return
		End If


		If eType = GetType(ObjectType) Then
			Dim mtDef As MTDefinition = Nothing

			' Definitions come from the database by the type's TypeId and are added in row order
			' without sorting. Each row becomes a new MTDefinition leaf node.
			Dim dt As DataTable = DBLayerWI.SelectTypeAssignedDefinitions(rootNode.DataSource, m_OType.TypeId)

			For Each Row As DataRow In dt.Rows
				mtDef = New MTDefinition(Row)
				Me.Children.Add(New MTDefinitionTreeNode(mtDef, rootNode))
			Next

			Return
		End If


		If eType = GetType(MTDefinition) Then

		End If
	End Sub
End Class

Public Class MTDefinitionTreeRootNode
	Inherits TreeGrid.TreeNode


#Region "Private Members"
	Private m_AppSpace As ApplicationSpace
	Private m_ds As ISH.XMLStructure.ISHDataSource
#End Region

#Region "Public Properties"
	Public ReadOnly Property DataSource As ISH.XMLStructure.ISHDataSource
		Get
			Return m_ds
		End Get
	End Property

	Public ReadOnly Property Appspace As ApplicationSpace
		Get
			Return Me.m_AppSpace
		End Get
	End Property
#End Region

	Sub New(ByVal appSpace As ApplicationSpace, ByVal ds As ISH.XMLStructure.ISHDataSource)
		' The root starts expanded so its top-level groups show immediately.
		Me.IsExpanded = True
		Me.m_AppSpace = appSpace
		Me.m_ds = ds

		' m_AppSpace and m_ds must be assigned before this call, because building the groups
		' triggers database queries through DataSource.
		LoadRootNodes()
	End Sub

	Private Sub LoadRootNodes()

		For Each oGroup As ObjectTypeGroup In m_AppSpace.RootGroups.Values.Select(Function(g) g).OrderBy(Function(g) g.Name)
			Me.Children.Add(New MTDefinitionTreeNode(oGroup, Me))
		Next

	End Sub

	Public Sub Filter()

		' Sets IsHidden on every descendant, leaving none of them visible.
		Dim allNodes As IEnumerable(Of TreeGrid.TreeNode) = Me.Descendants
		For Each oNode As TreeGrid.TreeNode In allNodes
			oNode.IsHidden = True
		Next
	End Sub
End Class

Public Class MTDefinitionTreeSearchResultNode
	Inherits TreeGrid.TreeNode

	Sub New()
	End Sub

End Class

Public Class AllocTimeUnitConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Return ""
	End Function

	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Return Nothing
	End Function
End Class
