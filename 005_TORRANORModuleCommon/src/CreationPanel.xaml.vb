' Shows the application space's object type groups in a tree, lets the user filter them by typed
' text, resize the panel with a thumb, and drag an object type out as a copy. On load and on
' reload, the tree is rebuilt from the root groups plus a leading group that collects the types
' with no group id. Filtering walks each root node recursively, so matching nodes and the
' ancestors of matches stay shown. A multi-value converter merges group and type dictionaries into
' one composite collection for binding.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports ISH.Wpf.Controls.VTreeView
Imports ISH.Wpf.Controls
Imports TORRANOR.Framework.Core

Public Class CreationPanel

    Private m_ds As ISH.XMLStructure.ISHDataSource
    Private m_AppSpace As TORRANOR.Framework.Core.ApplicationSpace

    Public Sub New(ds As ISH.XMLStructure.ISHDataSource, appSpace As TORRANOR.Framework.Core.ApplicationSpace)
        InitializeComponent()
        m_ds = ds
        m_AppSpace = appSpace
    End Sub

    ''' <summary>
    ''' UpdateLayout forces a layout pass after the tree is built, so a panel with no parent can
    ''' take its measured size as explicit Width and Height, which the resize handler then adjusts.
    ''' </summary>
    Private Sub CreationPanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LoadObjectTypeRootGroups()
        Me.UpdateLayout()
        If Me.Parent Is Nothing Then
            Me.Width = Me.ActualWidth
            Me.Height = Me.ActualHeight
        End If
    End Sub

    Private Sub onDragStarted(sender As Object, e As Primitives.DragStartedEventArgs)
        Dim t As System.Windows.Controls.Primitives.Thumb = sender
        t.Cursor = Cursors.Hand
    End Sub

#Region "Resizing"

    ''' <summary>
    ''' Width shrinks as the thumb moves right, while height grows as it moves down; for example,
    ''' 300 wide with a change of +40 gives 260. A resize that would leave the width at or below 150
    ''' or the height at or below 100 is ignored, not clamped.
    ''' </summary>
    Private Sub onDragDelta(sender As Object, e As Primitives.DragDeltaEventArgs)
        Dim yAdjust As Double = Me.ActualHeight + e.VerticalChange
        Dim xAdjust As Double = Me.ActualWidth - e.HorizontalChange
        If xAdjust > 150 AndAlso yAdjust > 100 Then
            Me.Width = xAdjust
            Me.Height = yAdjust
        End If
    End Sub

    Private Sub onDragCompleted(sender As Object, e As Primitives.DragCompletedEventArgs)
        Dim t As System.Windows.Controls.Primitives.Thumb = sender
        t.Cursor = Nothing
    End Sub

#End Region

#Region "Data"


    ''' <summary>
    ''' Rebuilds the tree from scratch. Root groups are sorted by name, then a virtual group with an
    ''' empty Guid, holding each type whose GroupId has no value, is inserted at index 0 so it comes
    ''' first. Clearing the data beforehand keeps a reload from adding the roots twice.
    ''' </summary>
    Private Sub LoadObjectTypeRootGroups()
        Dim groups As IEnumerable(Of Framework.Core.ObjectTypeGroupNode) = (From group In m_AppSpace.RootGroups.Values Select New Framework.Core.ObjectTypeGroupNode(group, False, Nothing)).ToList()
        Dim sortedGroups As List(Of Framework.Core.ObjectTypeGroupNode) = groups.OrderBy(Function(groupNode) groupNode.Name).ToList()
        Dim virtualGroup As New Framework.Core.ObjectTypeGroup(Guid.Empty, "(Allgemein)", "", "", Nothing)

        For Each t As Framework.Core.ObjectType In (From type In m_AppSpace.ObjectTypes.Values Where Not type.GroupId.HasValue).OrderBy(Function(type) type.Name)
            virtualGroup.Types.Add(t.TypeId, t)
        Next
        Dim virutalGroupNode As New Framework.Core.ObjectTypeGroupNode(virtualGroup, False, Nothing)
        sortedGroups.Insert(0, virutalGroupNode)

        trvObjectCreation.Data.ClearAll()
        trvObjectCreation.Data.AddRootItems(sortedGroups.ToArray)
    End Sub

    ''' <summary>
    ''' A drag starts only while the left button is held over an element whose data context is an
    ''' object type node. The tree's selected item, not the hit element, is what gets dragged, and
    ''' only if it is also an object type node. Errors are shown in a message box rather than
    ''' escaping the handler.
    ''' </summary>
    Private Sub trvObjectCreation_MouseMove(sender As Object, e As MouseEventArgs)
        Dim elem As FrameworkElement
        Try
            If e.LeftButton = MouseButtonState.Pressed Then
                Dim source As System.Windows.Media.Visual = sender
                elem = GetItemAtPosition(source, e.GetPosition(sender))

                If Not elem Is Nothing AndAlso TypeOf elem.DataContext Is Framework.Core.ObjectTypeNode Then
                    If Not trvObjectCreation.SelectedItem Is Nothing AndAlso TypeOf trvObjectCreation.SelectedItem Is Framework.Core.ObjectTypeNode Then
                        DragDrop.DoDragDrop(trvObjectCreation, trvObjectCreation.SelectedItem, DragDropEffects.Copy)
                    End If
                ElseIf Not elem Is Nothing Then
                    Dim group As Framework.Core.ObjectTypeGroupNode = TryCast(elem.DataContext, Framework.Core.ObjectTypeGroupNode)

                End If
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Drag/Drop Vorgang." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Drag/Drop...")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the topmost visual under the point when it is a FrameworkElement, otherwise Nothing,
    ''' so callers can read its DataContext.
    ''' </summary>
    Private Function GetItemAtPosition(source As System.Windows.Media.Visual, pos As Point) As FrameworkElement
        Dim hit As HitTestResult = System.Windows.Media.VisualTreeHelper.HitTest(source, pos)
        If Not hit Is Nothing AndAlso TypeOf hit.VisualHit Is FrameworkElement Then
            Return hit.VisualHit
        Else
            Return Nothing
        End If
    End Function

#End Region

    ''' <summary>
    ''' Reload errors go to the log handler, which shows them to the user.
    ''' </summary>
    Private Sub cmdReload_Click(sender As Object, e As RoutedEventArgs)
        Try
            LoadObjectTypeRootGroups()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(CreationPanel),
                                     "Fehler beim neuladen der Elementvorlagen.", ex)
        End Try

    End Sub

    Private Sub cmdFilter_Click(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' The filter text is lowercased once here, because Filter lowercases only node names and
    ''' compares them against the text as given.
    ''' </summary>
    Private Sub txtFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        For Each Item In trvObjectCreation.Data.Items
            Filter(Item, txtFilter.Text.ToLower)
        Next
    End Sub

    ''' <summary>
    ''' Returns whether Node ends up visible. An empty filter makes the whole subtree visible.
    ''' Otherwise a node is visible if its name contains the text or any child returns True, and
    ''' every child is still visited. For example, with filter "pum", group "Motors" is hidden
    ''' unless a child such as "Pump" matches.
    ''' </summary>
    Public Function Filter(Node As TreeNode, FilterText As String) As Boolean
        If FilterText = String.Empty Then
            ' show all nodes
            Node.Visibility = Visibility.Visible

            If Node.HasChildren = True Then
                For Each ChildNode In Node.Children
                    Filter(ChildNode, FilterText)
                Next
            End If
            Return True
        Else
            ' node visibility
            Node.Visibility = If(Node.Name.ToLower.Contains(FilterText) = True, Visibility.Visible, Visibility.Collapsed)
            If Node.Children.Count > 0 Then
                ' a node stays visible if one of its children fits the filter text
                For Each ChildNode In Node.Children
                    If Filter(ChildNode, FilterText) = True Then
                        Node.Visibility = Visibility.Visible
                    End If
                Next
            End If
            Return Node.Visibility = Visibility.Visible
        End If
    End Function

    ''' <summary>
    ''' Checks the group name, then its types' names, then child groups recursively, against the
    ''' filter box text, stopping at the first match.
    ''' </summary>
    Private Function GroupContainsText(Group As Framework.Core.ObjectTypeGroup) As Boolean
        If Group.Name.ToLower.Contains(txtFilter.Text.ToLower) Then
            Return True
        End If
        For Each Type In Group.Types.Values
            If Type.Name.ToLower.Contains(txtFilter.Text.ToLower) Then
                Return True
            End If
        Next
        For Each ChildGroup In Group.ChildGroups.Values
            If GroupContainsText(ChildGroup) Then
                Return True
            End If
        Next
        Return False
    End Function

End Class

Public Class ObjectTypeGroupConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Each group or type dictionary among the bound values becomes a CollectionContainer over its
    ''' Values, kept in the given order, so both render as one list. Values of other types are
    ''' skipped.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim oColl As New System.Windows.Data.CompositeCollection
        For i As Integer = 0 To values.Length - 1
            If TypeOf values(i) Is Dictionary(Of Integer, Framework.Core.ObjectTypeGroup) Then
                Dim groupDict As Dictionary(Of Integer, Framework.Core.ObjectTypeGroup) = values(i)
                Dim theContainer As New System.Windows.Data.CollectionContainer
                theContainer.Collection = groupDict.Values
                oColl.Add(theContainer)
            End If
            If TypeOf values(i) Is Dictionary(Of Integer, Framework.Core.ObjectType) Then
                Dim groupDict As Dictionary(Of Integer, Framework.Core.ObjectType) = values(i)
                Dim theContainer As New System.Windows.Data.CollectionContainer
                theContainer.Collection = groupDict.Values
                oColl.Add(theContainer)
            End If
        Next
        Return oColl
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
