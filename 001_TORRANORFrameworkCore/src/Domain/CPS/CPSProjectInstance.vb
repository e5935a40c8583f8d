' Defines two node types for the ISH VTreeView control: a dependency node that only carries an ID,
' name, node type and parent link, and an element node that works out its own icon, icon
' visibility and icon size and keeps an editable child list. ElementNode resolves its icon each
' time Image is read. For an element, it reads the object type's picture from the ApplicationSpace
' by TypeUID. For an interface, it asks the data source once per name and keeps the result in a
' dictionary shared by all instances. ImageVisibility and ImageSize both go through Image, and
' callers build the hierarchy with AddChild, RemoveChild and ClearChildren.
Namespace Domain.CPS

    Public Class DependencyTreeNode
        Inherits ISH.Wpf.Controls.VTreeView.TreeNode

        Public Shared IFImages As Dictionary(Of String, System.Windows.Media.Imaging.BitmapImage) = New Dictionary(Of String, System.Windows.Media.Imaging.BitmapImage)


        Public ReadOnly Property ID As String
        Public ReadOnly Property Parent As DependencyTreeNode

        Public Overrides Property Name As String

        Public Property NodeType As String

#Region "Formatting"

        Public Overrides ReadOnly Property Image As System.Windows.Media.ImageSource
            Get
                Return m_Image
            End Get
        End Property

        ''' <summary>
        ''' Collapsed whenever there is no image, so the tree reserves no room for a missing icon.
        ''' </summary>
        Public Overrides ReadOnly Property ImageVisibility As System.Windows.Visibility
            Get
                If Image Is Nothing Then
                    Return Windows.Visibility.Collapsed
                Else
                    Return Windows.Visibility.Visible
                End If
            End Get
        End Property

        ''' <summary>
        ''' Caps the icon at 16x16 by height alone and does not keep the aspect ratio: a 12x10 image
        ''' stays 12x10, a 40x10 image stays 40x10 because width is not checked, a 32x24 image
        ''' becomes 16x16, and no image or height 0 gives 0x0.
        ''' </summary>
        Public ReadOnly Property ImageSize As System.Windows.Size
            Get
                If Image IsNot Nothing Then
                    If Image.Height <> 0 AndAlso Image.Height <= 16 Then
                        Return New System.Windows.Size(Image.Width, Image.Height)
                    ElseIf Image.Height > 16 Then
                        Return New System.Windows.Size(16, 16)
                    End If
                End If

                Return New System.Windows.Size(0, 0)

            End Get
        End Property
#End Region



        Public Overrides ReadOnly Property Children As System.Collections.Generic.ICollection(Of ISH.Wpf.Controls.VTreeView.TreeNode)
            Get
                Return m_Children
            End Get
        End Property

        Dim m_Children As New List(Of ISH.Wpf.Controls.VTreeView.TreeNode)
        Dim m_Image As System.Windows.Media.ImageSource = Nothing
        Dim m_AppSpace As ApplicationSpace

        Dim m_ds As ISH.XMLStructure.ISHDataSource

        ''' <summary>
        ''' Stores each argument as given with no validation; linking the node into its parent's
        ''' Children collection is left to the caller.
        ''' </summary>
        Public Sub New(ByVal ID As String, Name As String, ByVal Parent As DependencyTreeNode, ByVal appSpace As ApplicationSpace, ds As ISH.XMLStructure.ISHDataSource, NodeType As String)
            MyBase.New()
            Me.ID = ID
            Me.Name = Name

            Me.m_AppSpace = appSpace
            Me.m_ds = ds

            Me.Parent = Parent
            Me.NodeType = NodeType
        End Sub
    End Class

    Public Class ElementNode
        Inherits ISH.Wpf.Controls.VTreeView.TreeNode

        ''' <summary>
        ''' Interface icons keyed by interface Name, shared by every ElementNode; a Nothing value
        ''' records that no image was found, so that name is not looked up again.
        ''' </summary>
        Public Shared IFImages As Dictionary(Of String, System.Windows.Media.Imaging.BitmapImage) = New Dictionary(Of String, System.Windows.Media.Imaging.BitmapImage)

        Public ReadOnly Property ID As String

        Public ReadOnly Property ElementType As ElementType
            Get
                Return m_ElementType
            End Get
        End Property

        ''' <summary>
        ''' Returns the live stack rather than a copy: after construction it holds exactly the one
        ''' Parent passed in, even if that was Nothing, and a caller's Push or Pop changes what this
        ''' node reports.
        ''' </summary>
        Public ReadOnly Property Parent As Stack(Of ElementNode)
            Get
                Return m_Parent
            End Get
        End Property

        Public Overrides Property Name As String

        ''' <summary>
        ''' Key into ApplicationSpace.ObjectTypes for Element nodes; element icons are not cached,
        ''' so a new value shows up on the next Image read.
        ''' </summary>
        Public Property TypeUID As Guid
            Get
                Return m_TypeUID
            End Get
            Set(value As Guid)
                m_TypeUID = value
            End Set
        End Property

#Region "Formatting"

        Public Overrides ReadOnly Property Image As System.Windows.Media.ImageSource
            Get

                Select Case Me.ElementType

                    Case Domain.CPS.ElementType.Element
                        ' Needs m_AppSpace, which only the seven-argument constructor sets.
                        Dim elementObjectType As ObjectType = m_AppSpace.ObjectTypes(m_TypeUID)
                        ' Each level of the Image.Image.Image chain is checked for Nothing, so a
                        ' type without a picture yields no icon instead of an exception.
                        If elementObjectType.Image IsNot Nothing AndAlso elementObjectType.Image.Image IsNot Nothing AndAlso elementObjectType.Image.Image.Image IsNot Nothing Then
                            Return elementObjectType.Image.Image.Image
                        Else
                            Return Nothing
                        End If
                    Case Domain.CPS.ElementType.[Interface]

                        If Not IFImages.ContainsKey(Name) Then

                            If m_ds IsNot Nothing Then
                                ' Asks the data source for images assigned under "OD_Interface" to
                                ' this name; only the first value of the returned dictionary is
                                ' kept, so with several images the pick depends on the
                                ' dictionary's order.
                                Dim IFImagesDict As Dictionary(Of Guid, System.Windows.Media.Imaging.BitmapImage) = DataImages.SelectAssignedImage(m_ds, "OD_Interface", Name)
                                If IFImagesDict.Count > 0 Then
                                    IFImages.Add(Name, IFImagesDict.Values(0))
                                End If
                            End If

                            ' Caches Nothing when there was no data source or no image, so a name
                            ' first shown by a node built without ds stays without an icon for
                            ' every later node of that name.
                            If Not IFImages.ContainsKey(Name) Then
                                IFImages.Add(Name, Nothing)
                            End If
                        End If
                        Return IFImages(Name)

                    Case Else
                        Return Nothing
                End Select

            End Get
        End Property

        Public Overrides ReadOnly Property ImageVisibility As System.Windows.Visibility
            Get
                If Image Is Nothing Then
                    Return Windows.Visibility.Collapsed
                Else
                    Return Windows.Visibility.Visible
                End If
            End Get
        End Property

        Public ReadOnly Property ImageSize As System.Windows.Size
            Get
                If Image IsNot Nothing Then
                    If Image.Height <> 0 AndAlso Image.Height <= 16 Then
                        Return New System.Windows.Size(Image.Width, Image.Height)
                    ElseIf Image.Height > 16 Then
                        Return New System.Windows.Size(16, 16)
                    End If
                End If

                Return New System.Windows.Size(0, 0)

            End Get
        End Property
#End Region

        Public Overrides ReadOnly Property Children As System.Collections.Generic.ICollection(Of ISH.Wpf.Controls.VTreeView.TreeNode)
            Get
                If m_Children.Count > 0 Then
                    ' Only the first child's type is checked. When it is an Element, every child is
                    ' returned sorted by Name.
                    If CType(m_Children.Item(0), ElementNode).ElementType = Domain.CPS.ElementType.Element Then
                        ' This branch returns a new list ordered by the default string comparer,
                        ' so Add or Remove on it leaves m_Children unchanged, while the other
                        ' branches hand out m_Children itself.
                        Return (From tChild In m_Children Order By tChild.Name).ToList
                    Else
                        Return m_Children
                    End If
                End If

                Return m_Children
            End Get
        End Property
        Dim m_ElementType As ElementType
        Dim m_Parent As New Stack(Of ElementNode)
        Dim m_Children As New List(Of ISH.Wpf.Controls.VTreeView.TreeNode)
        Dim m_TypeUID As Guid
        Dim m_AppSpace As ApplicationSpace

        Dim m_ds As ISH.XMLStructure.ISHDataSource

        ''' <summary>
        ''' Full constructor: it also keeps appSpace and ds, which Image needs for element icons and
        ''' for loading interface icons.
        ''' </summary>
        Sub New(ByVal ID As String, ByVal Name As String, ByVal ElementType As ElementType, ByVal Parent As ElementNode, TypeID As Guid, appSpace As ApplicationSpace, ds As ISH.XMLStructure.ISHDataSource)
            MyBase.New()

            Me.ID = ID
            Me.Name = Name
            Me.m_ElementType = ElementType
            Me.m_Parent.Push(Parent)

            Me.m_TypeUID = TypeID

            Me.m_AppSpace = appSpace
            Me.m_ds = ds

        End Sub

        ''' <summary>
        ''' Leaves m_AppSpace and m_ds as Nothing, so such a node cannot load an interface icon and
        ''' has no ApplicationSpace to look up an element's type in.
        ''' </summary>
        Sub New(ByVal ID As String, ByVal Name As String, ByVal ElementType As ElementType, ByVal Parent As ElementNode, TypeID As Guid)
            MyBase.New()

            Me.ID = ID
            Me.Name = Name
            Me.m_ElementType = ElementType
            Me.m_Parent.Push(Parent)

            Me.m_TypeUID = TypeID

        End Sub

        ''' <summary>
        ''' AddChild, RemoveChild and ClearChildren edit the backing list directly and none of them
        ''' sets the child's Parent; RemoveChild drops only the first matching entry and does
        ''' nothing if there is none.
        ''' </summary>
        Public Sub AddChild(ByVal Element As ElementNode)
            m_Children.Add(Element)
        End Sub

        Public Sub RemoveChild(ByVal Element As ElementNode)
            m_Children.Remove(Element)
        End Sub

        Public Sub ClearChildren()
            m_Children.Clear()
        End Sub

    End Class

End Namespace
