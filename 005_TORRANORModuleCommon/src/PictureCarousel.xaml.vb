' Code-behind for a list of images with left and right buttons that move the selection by one and
' scroll the selected entry into view. Double-clicking the preview or a list entry opens the
' Document stored in the selected image's Tag through the PictureCarouselViewModel set as
' DataContext.
Imports ISH.BLL.Documents
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Input

Public Class PictureCarousel


    Private Sub cmdLeft_Click(sender As Object, e As RoutedEventArgs) Handles cmdLeft.Click
        ' Stepping only happens while an item is selected, so the buttons do nothing on an empty
        ' or unselected list.
        If Me.lstImages.SelectedItem IsNot Nothing Then
            If Me.lstImages.SelectedIndex > 0 Then
                Me.lstImages.SelectedIndex -= 1
                ' The item container, not the data item, is scrolled, because the list holds
                ' BitmapImage objects rather than elements.
                CType(Me.lstImages.ItemContainerGenerator.ContainerFromIndex(Me.lstImages.SelectedIndex), ListViewItem).BringIntoView()
            End If
        End If
    End Sub

    Private Sub cmdRight_Click(sender As Object, e As RoutedEventArgs) Handles cmdRight.Click
        If Me.lstImages.SelectedItem IsNot Nothing Then
            If Me.lstImages.SelectedIndex < Me.lstImages.Items.Count Then
                Me.lstImages.SelectedIndex += 1
                CType(Me.lstImages.ItemContainerGenerator.ContainerFromIndex(Me.lstImages.SelectedIndex), ListViewItem).BringIntoView()
            End If
        End If
    End Sub


    Private Sub imgPreview_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Only a left-button double click opens the document; single clicks fall through via the
        ' ClickCount check.
        If e.ChangedButton = MouseButton.Left AndAlso e.ClickCount = 2 Then
            OpenSelectedDocument()
        End If
    End Sub

    Private Sub lstImages_MouseDoubleClick(Sender As Object, e As MouseButtonEventArgs)
        OpenSelectedDocument()
    End Sub

    Private Sub OpenSelectedDocument()
        ' Items are BitmapImage instances that carry their Document in the Tag property; no
        ' selection or a missing Tag opens nothing.
        Dim img = TryCast(Me.lstImages.SelectedItem, BitmapImage)
        If img IsNot Nothing Then
            Dim d = CType(img.GetValue(Windows.FrameworkElement.TagProperty), ISH.BLL.Documents.Document)
            If d IsNot Nothing Then
                ' The DataContext must be a PictureCarouselViewModel, otherwise this cast throws.
                CType(Me.DataContext, PictureCarouselViewModel).OpenDocument(d)
            End If
        End If
    End Sub

End Class
