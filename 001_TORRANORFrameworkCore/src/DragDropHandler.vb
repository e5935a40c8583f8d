Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
''' <summary>
''' Handles the Drag and Drop Operations of any object which is hosted by any container.
''' </summary>
Public Class DragDropHandler
    ''' <summary>
    ''' internal field
    ''' </summary>
    Private m_DragElement As FrameworkElement

    ''' <summary>
    ''' Read by GetValue only when no callback is set; Nothing for handlers registered with a
    ''' callback.
    ''' </summary>
    Private m_DragElementSource As System.Windows.DependencyProperty

    Private m_Enabled As Boolean = True
    ''' <summary>
    ''' Armed by a real left press in OnMouseDown and cleared after the drag, or by a move
    ''' without the left button.
    ''' </summary>
    Private m_dragging As Boolean = False
    ''' <summary>
    ''' True only while DoDragDrop runs, so this element's DragEnter and DragOver refuse its own
    ''' data.
    ''' </summary>
    Private m_inDragDrop As Boolean = False
    ''' <summary>
    ''' Set after a drag, so the following MouseUp does not re-raise MouseDown.
    ''' </summary>
    Private m_hasDragDropped As Boolean = False
    ''' <summary>
    ''' Marks the MouseDown raised from OnMouseUp, so OnMouseDown ignores it.
    ''' </summary>
    Private m_MouseDownFromUp As Boolean = False
    Private m_DragStartPoint As Point
    Private m_Formats As Type()
    Private m_Effects As System.Windows.DragDropEffects
    ''' <summary>
    ''' Callback function leads back to the viewmodel of the view 
    ''' </summary>
    ''' <remarks> sender is in this case the Drag and Drop handler object</remarks>
    Private m_GetValueCallback As Func(Of DragDropHandler, Object)

    ''' <summary>
    ''' All registered handlers.
    ''' </summary>
    Private Shared m_Handler As List(Of DragDropHandler) = New List(Of DragDropHandler)

    ''' <summary>
    ''' Raised when the drag operation completed, not if it was dropped
    ''' </summary>
    Public Event DragCompleted(sender As Object, e As DragCompletedEventArgs)
    ''' <summary>
    ''' Get the complete Drag/Drop handler
    ''' </summary>
    Public Shared ReadOnly Property Handler As List(Of DragDropHandler)
        Get
            Return m_Handler
        End Get
    End Property
    ''' <summary>
    ''' Returns the first registered handler which is currently in a drag operation.
    ''' </summary>
    ''' <value>A single instance from the handler lists</value>
    Public Shared ReadOnly Property InDragDropHandler As DragDropHandler
        Get
            ' First match in registration order.
            For Each dh As DragDropHandler In m_Handler
                If dh.InDragDrop Then Return dh
            Next

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DragSource As FrameworkElement
        Get
            Return m_DragElement
        End Get
    End Property

    Public ReadOnly Property InDragDrop As Boolean
        Get
            Return m_inDragDrop
        End Get
    End Property

    ''' <summary>
    ''' Only checked in OnMouseMove, so it blocks starting a drag but not accepting drops.
    ''' </summary>
    Public Property Enabled As Boolean
        Get
            Return m_Enabled
        End Get
        Set(value As Boolean)
            m_Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Position of the handler in the list of registered handlers
    ''' </summary>
    Private _Number As Integer
    ''' <summary>
    ''' Set by Register to the index the handler gets in Handler.
    ''' </summary>
    Public Property Number As Integer
        Get
            Return _Number
        End Get
        Set(value As Integer)
            _Number = value
        End Set
    End Property

    ''' <summary>
    ''' Shortcut to the Ctor for a single source of Drag/Drop operations
    ''' </summary>
    ''' <param name="DragElement">Framework element to handle</param>
    ''' <param name="DragElementSource">Property to get a Datacontext from an drag control</param>
    Public Sub New(ByVal DragElement As FrameworkElement, ByVal DragElementSource As DependencyProperty)
        ' No drop, no effects, no formats: the handler acts only as a drag source.
        Me.New(DragElement, DragElementSource, False, DragDropEffects.None)
    End Sub

    ''' <summary>
    ''' Creates a handler which takes the dragged data from a dependency property of the element.
    ''' </summary>
    ''' <param name="DragElement">Element whose mouse and drag events are handled</param>
    ''' <param name="DragElementSource">Property which provides the dragged data</param>
    ''' <param name="AllowDrop">Boolean flag to set the state if it has any drop capability</param>
    ''' <param name="Effects">DragDropEffects flag to set the capability how the drop should react</param>
    ''' <param name="Formats">Types which may be dropped on the element</param>
    Public Sub New(ByVal DragElement As FrameworkElement, DragElementSource As DependencyProperty, AllowDrop As Boolean, Effects As DragDropEffects, ParamArray Formats As Type())
        m_DragElement = DragElement
        m_DragElementSource = DragElementSource
        m_Formats = Formats
        m_Effects = Effects

        ' register Mouse events
        If DragDropHandler.GetHandlers(DragElement).Count = 0 Then
            AddHandler DragElement.MouseDown, AddressOf Me.OnMouseDown
            AddHandler DragElement.MouseUp, AddressOf Me.OnMouseUp
            AddHandler DragElement.MouseMove, AddressOf Me.OnMouseMove
            AddHandler DragElement.DragEnter, AddressOf OnDragEnter
            AddHandler DragElement.DragOver, AddressOf OnDragOver
        End If

        ' Every handler built for the element overwrites this, so the last one decides.
        DragElement.AllowDrop = AllowDrop
    End Sub

    ''' <summary>
    ''' Creates a handler which takes the dragged data from a callback. 
    ''' </summary>
    ''' <param name="DragElement">Element whose mouse and drag events are handled</param>
    ''' <param name="DragElementSource">Property which provides the dragged data</param>
    ''' <param name="AllowDrop">Boolean flag to set the state if it has any drop capability</param>
    ''' <param name="Effects">DragDropEffects flag to set the capability how the drop should react</param>
    ''' <param name="getValueCallback">Callback which returns the dragged data</param>
    ''' <param name="Formats">Types which may be dropped on the element</param>
    Public Sub New(ByVal DragElement As FrameworkElement, DragElementSource As DependencyProperty, AllowDrop As Boolean, Effects As DragDropEffects, getValueCallback As Func(Of DragDropHandler, Object), ParamArray Formats As Type())
        m_DragElement = DragElement
        m_DragElementSource = DragElementSource
        m_Formats = Formats
        m_Effects = Effects
        m_GetValueCallback = getValueCallback

        ' register Mouse events
        If DragDropHandler.GetHandlers(DragElement).Count = 0 Then
            AddHandler DragElement.MouseDown, AddressOf Me.OnMouseDown
            AddHandler DragElement.MouseUp, AddressOf Me.OnMouseUp
            AddHandler DragElement.MouseMove, AddressOf Me.OnMouseMove
            AddHandler DragElement.DragEnter, AddressOf OnDragEnter
            AddHandler DragElement.DragOver, AddressOf OnDragOver
        End If

        DragElement.AllowDrop = AllowDrop
    End Sub


    ''' <summary>
    ''' Creates and registers a handler which takes the dragged data from a dependency property.
    ''' </summary>
    ''' <param name="DragElement">Element whose mouse and drag events are handled</param>
    ''' <param name="DragElementSource">Property which provides the dragged data</param>
    ''' <param name="AllowDrop">Whether objects may be dropped on the element</param>
    ''' <param name="Effects">The possibility for the displayed dropping</param>
    ''' <param name="Formats">Types which may be dropped on the element</param>
    ''' <returns>The registered handler</returns>
    Public Shared Function Register(DragElement As FrameworkElement, ByVal DragElementSource As DependencyProperty, AllowDrop As Boolean, Effects As DragDropEffects, ParamArray Formats As Type()) As DragDropHandler
        Dim dropHandler As DragDropHandler = New DragDropHandler(DragElement, DragElementSource, AllowDrop, Effects, Formats)
        ' Number is taken before Add, so it equals the handler's index; the first handler gets
        ' 0.
        dropHandler.Number = m_Handler.Count
        m_Handler.Add(dropHandler)
        Return dropHandler
    End Function

    ''' <summary>
    ''' Creates and registers a handler which takes the dragged data from a callback.
    ''' </summary>
    ''' <param name="DragElement">Any Element can act as an control</param>
    ''' <param name="getValueCallback">Callback which returns the dragged data</param>
    ''' <param name="AllowDrop">is a flag to display an dropping effect</param>
    ''' <param name="Effects">is a flag to specify the effect to display</param>
    ''' <param name="Formats">Typelist to check if the type is compatible</param>
    ''' <returns>The registered handler</returns>
    Public Shared Function Register(DragElement As FrameworkElement, getValueCallback As Func(Of DragDropHandler, Object), AllowDrop As Boolean, Effects As DragDropEffects, ParamArray Formats As Type()) As DragDropHandler
        Dim dropHandler As DragDropHandler = New DragDropHandler(DragElement, Nothing, AllowDrop, Effects, getValueCallback, Formats)
        dropHandler.Number = m_Handler.Count
        m_Handler.Add(dropHandler)
        Return dropHandler
    End Function

    ''' <summary>
    ''' Raises a MouseDown event on the element when the mouse is released without a drag and drop.
    ''' </summary>
    ''' <param name="sender">The element</param>
    ''' <param name="e">Mouse event data</param>
    Public Sub OnMouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' A release without a drag raises MouseDown on the element. The flag around RaiseEvent
        ' keeps OnMouseDown from arming a drag for it.
        If Not m_hasDragDropped Then
            m_MouseDownFromUp = True
            m_DragElement.RaiseEvent(New System.Windows.Input.MouseButtonEventArgs(e.MouseDevice, e.Timestamp, e.ChangedButton) With {.RoutedEvent = UIElement.MouseDownEvent, .Source = m_DragElement})
            m_MouseDownFromUp = False
        End If
        ' Reset on every release, so only the MouseUp right after a drag skips the re-raise.
        m_hasDragDropped = False
    End Sub

    ''' <summary>
    ''' When the mouse button down 
    ''' </summary>
    ''' <param name="sender">The element</param>
    ''' <param name="e">Mouse event data</param>
    ''' <remarks>Walks up the visual tree from the hit element; no drag starts on scrollbars.
    ''' A click on an already selected grid cell without CTRL or SHIFT is marked as handled.</remarks>
    Public Sub OnMouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)

        ' Ignores the MouseDown raised from OnMouseUp so it cannot start a new drag.
        If (Not m_MouseDownFromUp AndAlso e.LeftButton = Windows.Input.MouseButtonState.Pressed) Then
            ' capture the mouse only when the control is not for scrollbars
            Dim hit As HitTestResult = VisualTreeHelper.HitTest(m_DragElement, e.GetPosition(m_DragElement))
            ' Walks from the hit visual up to the root. Any scrollbar part on the way ends the
            ' handler without arming a drag.
            If (Not hit Is Nothing AndAlso Not hit.VisualHit Is Nothing) Then

                Dim element As FrameworkElement = DirectCast(hit.VisualHit, FrameworkElement)
                While Not element Is Nothing
                    Dim elementType As String = element.GetType.Name.ToLower
                    If (elementType Like "*scrollbar*" OrElse elementType = "classicborderdecorator" OrElse elementType = "rectangle") Then
                        Exit Sub
                    Else
                        ' A press on an already selected grid cell without Ctrl or Shift is
                        ' marked handled. The grid then does not act on it, and the current
                        ' selection stays as it is for the drag.
                        If (Not My.Computer.Keyboard.CtrlKeyDown AndAlso Not My.Computer.Keyboard.ShiftKeyDown AndAlso Not TypeOf (element) Is System.Windows.Controls.ListViewItem) Then
                            If (TypeOf (element) Is ISH.Wpf.Controls.DataGridCell) Then
                                If (DirectCast(element, ISH.Wpf.Controls.DataGridCell).IsSelected) Then
                                    e.Handled = True
                                End If
                            End If
                        End If
                    End If
                    element = VisualTreeHelper.GetParent(element)
                End While
            End If

            ' Arms a drag only if the element has not captured the mouse, and keeps the start
            ' point for the distance check.
            If (Not m_DragElement.IsMouseCaptured) Then                    
                m_dragging = True
                m_DragStartPoint = e.GetPosition(m_DragElement)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts the drag and drop operation when the mouse has moved far enough with the left button pressed.
    ''' </summary>
    ''' <param name="sender">The element</param>
    ''' <param name="e">Mouse event data</param>
    Private Sub OnMouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If Not m_Enabled Then
            Return
        End If

        If (m_dragging AndAlso e.LeftButton = Windows.Input.MouseButtonState.Pressed) Then
            ' check the current mouse location -> only start a drop if element moved away enough.
            Dim newDragStartPoint As Point = e.GetPosition(m_DragElement)
            ' A drag starts only after more than 5 device-independent units on either axis.
            ' From (10,10), moving to (16,10) starts it, but (15,15) does not.
            If (Math.Abs(newDragStartPoint.X - m_DragStartPoint.X) > 5 OrElse Math.Abs(newDragStartPoint.Y - m_DragStartPoint.Y) > 5) Then
                ' dont start if a scrollbar was hit
                Dim hit As HitTestResult = VisualTreeHelper.HitTest(m_DragElement, e.GetPosition(m_DragElement))
                ' Checked again at the current position; any type name containing "scroll"
                ' blocks the drag here.
                If (Not hit Is Nothing AndAlso Not hit.VisualHit Is Nothing AndAlso (hit.VisualHit.GetType.Name.ToLower Like "*scroll*")) Then
                    Exit Sub
                End If
                ' Set before DoDragDrop so this element rejects its own data while dragging.
                m_inDragDrop = True
                ' get the data that the user dragged
                Dim dragData As New DataObject
                ' Collects the value of every handler on the element. SetData(Object) uses the
                ' value's type full name as the format, so two values of the same type leave
                ' only the last one.
                For Each lHandler As DragDropHandler In DragDropHandler.GetHandlers(m_DragElement)
                    Dim value As Object = lHandler.GetValue
                    If value IsNot Nothing Then
                        dragData.SetData(value)
                    End If
                Next

                If dragData IsNot Nothing Then

                    ' note the event handler will continue from this point immediatelly
                    ' meaning following code is executed right away but long before the actual data is dropped!
                    Dim dragResult As DragDropEffects = System.Windows.DragDrop.DoDragDrop(m_DragElement, dragData, DragDropEffects.Copy)

                    ' Makes the next MouseUp skip the re-raise of MouseDown.
                    m_hasDragDropped = True
                    ' DragCompleted is raised if the target accepted, or if this handler has
                    ' any effect set. With Effects None and no accepting target, it is not
                    ' raised.
                    If ((dragResult Or m_Effects) <> 0) Then
                        AfterDrag(New DragCompletedEventArgs(Me, dragData))
                    End If
                End If

                ' reset indicator flag
                m_inDragDrop = False
                m_dragging = False
            End If
        Else
            ' Moving without the left button disarms a pending drag.
            m_dragging = False
        End If
    End Sub

    ''' <summary>
    ''' Returns the dragged data; a collection with a single item returns that item.
    ''' </summary>
    Public Function GetValue() As Object
        Dim value As Object = Nothing
        ' A callback takes precedence over the dependency property.
        If m_GetValueCallback IsNot Nothing Then
            value = m_GetValueCallback(Me)
        Else
            value = m_DragElement.GetValue(m_DragElementSource)
            ' A collection with exactly one item is unwrapped to that item. Empty or larger
            ' collections are returned as they are. The count needs a full enumeration.
            If TypeOf value Is IEnumerable AndAlso Not TypeOf value Is String Then
                Dim count As Integer = 0
                Dim firstItem As Object = Nothing
                For Each lVal In CType(value, IEnumerable)
                    If count = 0 Then firstItem = lVal
                    count = count + 1
                Next
                If (count = 1) Then
                    value = firstItem
                Else
                    Return value
                End If
            End If
        End If
        Return value
    End Function

    ''' <summary>
    ''' Raises the DragCompleted event.
    ''' </summary>
    ''' <param name="e">Event data</param>
    Private Sub AfterDrag(e As DragCompletedEventArgs)
        RaiseEvent DragCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' check if the operation is allowed based on its types to make them save 
    ''' </summary>
    ''' <param name="sender">The element</param>
    ''' <param name="e">Drag event data</param>
    Private Sub OnDragEnter(sender As System.Object, e As System.Windows.DragEventArgs)
        ' Starts at None, so the drop is refused unless a format matches.
        e.Effects = DragDropEffects.None
        ' A handler without formats never accepts drops, even with AllowDrop set.
        If (Not m_inDragDrop AndAlso Not m_Formats Is Nothing AndAlso m_Formats.Length > 0) Then
            For Each format As String In e.Data.GetFormats
                For Each lDragDropHandler As DragDropHandler In DragDropHandler.GetHandlers(m_DragElement)
                    ' Formats of all handlers on the element are checked. The names match
                    ' because SetData(Object) stores data under the type's full name. The
                    ' effect comes from this handler's m_Effects.
                    For Each type As Type In lDragDropHandler.m_Formats
                        If format = type.FullName Then
                            e.Effects = m_Effects Or e.AllowedEffects
                            Exit For
                        End If
                    Next
                Next

            Next
        End If
    End Sub


    ''' <summary>
    ''' Sets the allowed effects while the data is dragged over the element.
    ''' </summary>
    ''' <param name="sender">The element</param>
    ''' <param name="e">Drag event data</param>
    Private Sub OnDragOver(sender As System.Object, e As System.Windows.DragEventArgs)
        ' DragOver fires repeatedly and needs the effect set each time; the check is the same
        ' as in DragEnter.
        e.Effects = DragDropEffects.None
        If (Not m_inDragDrop AndAlso Not m_Formats Is Nothing AndAlso m_Formats.Length > 0) Then
            For Each format As String In e.Data.GetFormats
                For Each lDragDropHandler As DragDropHandler In DragDropHandler.GetHandlers(m_DragElement)
                    For Each type As Type In lDragDropHandler.m_Formats
                        If format = type.FullName Then
                            e.Effects = m_Effects Or e.AllowedEffects
                            Exit For
                        End If
                    Next
                Next

            Next
        End If
    End Sub


    Private Sub OnGiveFeedback(sender As Object, e As GiveFeedbackEventArgs)
    End Sub
   
    ''' <summary>
    ''' Returns all registered handlers of the element.
    ''' </summary>
    ''' <param name="dragElement">The element</param>
    Public Shared Function GetHandlers(dragElement As FrameworkElement) As List(Of DragDropHandler)
        ' Returns a new list in registration order, empty when the element has none. Elements
        ' are compared by reference.
        Dim lHandlers As New List(Of DragDropHandler)
        If (Not m_Handler Is Nothing) Then
            For Each tHandler As DragDropHandler In m_Handler
                If (Object.Equals(tHandler.DragSource, dragElement)) Then
                    lHandlers.Add(tHandler)
                End If
            Next
        End If

        Return lHandlers
    End Function

    ''' <summary>
    ''' Returns the first handler registered for the element, or Nothing.
    ''' </summary>
    Public Shared Function GetHandler(dragElement As FrameworkElement) As DragDropHandler
        If (Not m_Handler Is Nothing) Then
            For Each lHandler As DragDropHandler In m_Handler
                If (Object.Equals(lHandler.DragSource, dragElement)) Then
                    Return lHandler
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Toggles only the first handler of the element. For handlers made by Register, that is
    ''' the one wired to the mouse events, so it controls drag start for the whole element.
    ''' </summary>
    Public Shared Sub SetHandlerState(dragElement As FrameworkElement, Enabled As Boolean)
        Dim lHandler As DragDropHandler = DragDropHandler.GetHandler(dragElement)
        If (Not lHandler Is Nothing) Then
            lHandler.Enabled = Enabled
        End If
    End Sub
  
End Class
