' Finds related elements in a WPF tree: the text-editing part inside several input controls, the
' nearest ancestor of a type in the visual tree, or the first descendant of an exact type in the
' visual or logical tree, searched depth first, with Nothing when none fits.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Namespace GenericControls.Behaviors
Friend Module ElementHelper
  Public Function GetTextBox(d As DependencyObject) As TextBoxBase
    Dim txt As TextBoxBase = Nothing
    If TypeOf d Is TextBoxBase Then
      txt = TryCast(d, TextBox)
    ElseIf TypeOf d Is ComboBox Then
      Dim c As ComboBox = TryCast(d, ComboBox)
      ' The editable text box is looked up by name in the applied template, so it is found only
      ' once the template exists.
      txt = TryCast(c.Template.FindName("PART_EditableTextBox", c), TextBox)
    ElseIf TypeOf d Is DatePicker Then
      Dim dt As DatePicker = TryCast(d, DatePicker)
      txt = TryCast(dt.Template.FindName("PART_TextBox", dt), TextBox)
    ElseIf TypeOf d Is RichTextBox Then
      txt = TryCast(d, RichTextBox)
    End If
    Return txt
  End Function


  ''' <summary>
  ''' The search starts at the parent, so the element itself is never returned, and it yields
  ''' Nothing at the root.
  ''' </summary>
  Public Function GetParent(Of T As Class)(element As DependencyObject) As T
    While element IsNot Nothing
      Dim parent = VisualTreeHelper.GetParent(element)
      Dim p = TryCast(parent, T)
      If p IsNot Nothing Then
        Return p
      End If
      element = parent
    End While
    Return Nothing
  End Function

  Public Function GetVisualChild(Of T As Visual)(referenceVisual As Visual) As T
    Dim child As Visual = Nothing
    For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(referenceVisual) - 1
      child = TryCast(VisualTreeHelper.GetChild(referenceVisual, i), Visual)
      ' Only the exact runtime type matches, not subclasses; a miss leaves a non-T in child, which
      ' the final TryCast turns into Nothing.
      If child IsNot Nothing AndAlso child.[GetType]() Is GetType(T) Then
        Exit For
      End If
      If child IsNot Nothing Then
        child = GetVisualChild(Of T)(child)
        If child IsNot Nothing AndAlso child.[GetType]() Is GetType(T) Then
          Exit For
        End If
      End If
    Next
    Return TryCast(child, T)
  End Function

  Public Function GetLogicalChild(Of T As DependencyObject)(referenceVisual As DependencyObject) As T
    Dim child As DependencyObject = Nothing
    For Each obj In LogicalTreeHelper.GetChildren(referenceVisual)
      ' Logical children can be plain objects such as strings, which TryCast skips.
      child = TryCast(obj, DependencyObject)
      If child IsNot Nothing AndAlso child.[GetType]() Is GetType(T) Then
        Exit For
      End If
      If child IsNot Nothing Then
        child = GetLogicalChild(Of T)(child)
        If child IsNot Nothing AndAlso child.[GetType]() Is GetType(T) Then
          Exit For
        End If
      End If
    Next
    Return TryCast(child, T)
  End Function
End Module
End Namespace
