' Shows placeholder text over an element by putting a PlaceholderAdorner in its adorner layer,
' driven by the attached PlaceholderText property. A non-null text is attached at once if the
' element is loaded, or else when Loaded fires. Setting Nothing drops the pending Loaded handler
' and the adorner. Each attach first removes existing placeholder adorners, so repeated changes do
' not stack them.
Imports System.Windows
Imports System.Windows.Documents

Namespace GenericControls.Behaviors
Public Class PlaceholderTextBehavior
  Public Shared ReadOnly PlaceholderTextProperty As DependencyProperty = DependencyProperty.RegisterAttached("PlaceholderText", GetType(String), GetType(PlaceholderTextBehavior), New PropertyMetadata(Nothing, AddressOf OnPlaceHolderTextPropertyChanged))

  Public Shared Function GetPlaceholderText(element As UIElement) As String
    Return TryCast(element.GetValue(PlaceholderTextProperty), String)
  End Function

  Public Shared Sub SetPlaceholderText(element As UIElement, value As String)
    element.SetValue(PlaceholderTextProperty, value)
  End Sub

  Private Shared Sub OnPlaceHolderTextPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    Dim element As FrameworkElement = TryCast(d, FrameworkElement)
    If element IsNot Nothing Then
      If e.NewValue IsNot Nothing Then
        If element.IsLoaded Then
          AttachPlaceholderText(d, New RoutedEventArgs())
        Else
          ' Removing before adding keeps a single Loaded handler when the text changes several
          ' times before loading.
          element.RemoveHandler(FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf AttachPlaceholderText))
          element.AddHandler(FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf AttachPlaceholderText))
        End If
      Else
        element.RemoveHandler(FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf AttachPlaceholderText))
        RemovePlaceholderAdorners(element)
      End If
    End If
  End Sub

  Private Shared Sub AttachPlaceholderText(sender As Object, e As RoutedEventArgs)
    Dim element As FrameworkElement = TryCast(sender, FrameworkElement)
    If element IsNot Nothing Then
      ' GetAdornerLayer gives Nothing when no adorner layer lies above the element, and then
      ' nothing is added this time.
      Dim adornerLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(element)
      If adornerLayer IsNot Nothing Then
        RemovePlaceholderAdorners(element)
        ' The text is read from the property at attach time, so a value changed before loading is
        ' picked up when Loaded fires.
        adornerLayer.Add(New PlaceholderAdorner(element, TryCast(element.GetValue(PlaceholderTextProperty), String)))
      End If
    End If
  End Sub

  Private Shared Sub RemovePlaceholderAdorners(element As FrameworkElement)
    Dim layer As AdornerLayer = AdornerLayer.GetAdornerLayer(element)
    If layer IsNot Nothing Then
      Dim adorners As Adorner() = layer.GetAdorners(element)
      If adorners IsNot Nothing Then
        For Each existing As Adorner In adorners
          ' Only placeholder adorners are removed; other adorners on the element stay.
          If TypeOf existing Is PlaceholderAdorner Then layer.Remove(existing)
        Next
      End If
    End If
  End Sub
End Class
End Namespace
