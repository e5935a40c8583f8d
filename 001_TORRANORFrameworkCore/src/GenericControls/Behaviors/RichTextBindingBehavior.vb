' Keeps a RichTextBox and a bindable RTF string in step in both directions. Setting Attach to True
' subscribes to TextChanged, which serialises the whole document to RTF and writes it into
' DocumentText. Setting DocumentText from outside, such as through a binding, loads that RTF into
' the editor. A shared flag, set only during the editor-to-property write, stops that write from
' being loaded straight back, and both paths reselect the caret range captured before they select
' the whole document.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Namespace GenericControls.Behaviors
Public Class RichTextBindingBehavior
    ''' <summary>
    ''' Shared by every attached editor and True only between the two assignments in OnTextChanged,
    ''' so OnDocumentTextPropertyChanged can tell the behavior's own writes from outside ones.
    ''' </summary>
    Private Shared _IsUpdating As Boolean
    Public Shared ReadOnly AttachProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("Attach", GetType(Boolean), GetType(RichTextBindingBehavior), _
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnAttachPropertyChanged))

    ''' <summary>
    ''' Two-way by default, so a plain binding in markup carries editor changes back to its source
    ''' without setting Mode.
    ''' </summary>
    Public Shared ReadOnly DocumentTextProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("DocumentText", GetType(String), GetType(RichTextBindingBehavior), _
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnDocumentTextPropertyChanged))
    ' Gets the value of the attach Property of the RichTextBox
    <AttachedPropertyBrowsableForType(GetType(RichTextBox))> _
    Public Shared Function GetAttach(obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(AttachProperty))
    End Function
    ' Sets the value of the attach Property to the RichTextBox
    <AttachedPropertyBrowsableForType(GetType(RichTextBox))> _
    Public Shared Sub SetAttach(obj As DependencyObject, value As Boolean)
        obj.SetValue(AttachProperty, value)
    End Sub

    Private Shared Sub OnAttachPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Adds the event handler when attached, otherwise removes it
        Dim editor = TryCast(d, RichTextBox)
        If editor Is Nothing Then
            Return
        End If

        ' False removes the same shared handler that True added; AddHandler does not check for an
        ' existing subscription, so two True assignments in a row subscribe twice.
        If CBool(e.NewValue) Then
            AddHandler editor.TextChanged, AddressOf OnTextChanged
        Else
            RemoveHandler editor.TextChanged, AddressOf OnTextChanged
        End If
    End Sub
    Private Shared Sub OnTextChanged(sender As Object, e As TextChangedEventArgs)
        ' Saves the whole document as Rtf into a MemoryStream and restores the selection afterwards.
        Dim editor = TryCast(sender, RichTextBox)
        Dim xamlMemoryStream = New MemoryStream()
        Dim startTextSelection = editor.Selection.Start
        Dim endTextSelection = editor.Selection.[End]


        ' Saving goes through the selection, so the whole document is selected first; otherwise
        ' only the user's selected range would be written.
        editor.SelectAll()
        editor.Selection.Save(xamlMemoryStream, DataFormats.Rtf)

        editor.Selection.[Select](startTextSelection, endTextSelection)
        ' Without the flag, the property callback would load the just-saved RTF back into this
        ' same editor while the user is typing.
        _IsUpdating = True
        SetDocumentText(editor, Encoding.UTF8.GetString(xamlMemoryStream.ToArray()))
        _IsUpdating = False
    End Sub
    ' Get the current content of the document Text
    <AttachedPropertyBrowsableForType(GetType(RichTextBox))> _
    Public Shared Function GetDocumentText(obj As DependencyObject) As String
        Return DirectCast(obj.GetValue(DocumentTextProperty), String)
    End Function
    ' Set the current content of the document Text
    <AttachedPropertyBrowsableForType(GetType(RichTextBox))> _
    Public Shared Sub SetDocumentText(obj As DependencyObject, value As String)
        obj.SetValue(DocumentTextProperty, value)
    End Sub

    Private Shared Sub OnDocumentTextPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Only outside writes reach the editor; ConvertFromRtf ignores a Nothing value or a target
        ' that is not a RichTextBox.
        If Not _IsUpdating Then
            ConvertFromRtf(TryCast(d, RichTextBox), TryCast(e.NewValue, String))
        End If
    End Sub
    ' Encode again the newValue with MemoryStream and preserve the start and end of selection
    Private Shared Sub ConvertFromRtf(editor As RichTextBox, text As String)
        If editor IsNot Nothing AndAlso text IsNot Nothing Then
            Dim xamlMemoryStream = New MemoryStream(Encoding.Default.GetBytes(text))
            Dim startTextSelection = editor.Selection.Start
            Dim endTextSelection = editor.Selection.[End]


            editor.SelectAll()
            ' Load on a whole-document selection replaces all of the existing content with the
            ' parsed RTF.
            editor.Selection.Load(xamlMemoryStream, DataFormats.Rtf)
            editor.Selection.[Select](startTextSelection, endTextSelection)
        End If
    End Sub


End Class
End Namespace
