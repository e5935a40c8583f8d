' Code-behind for a WPF document list that passes user actions to the DocumentViewerViewModel
' found in its DataContext: row double-clicks, switching between list and block view, selection
' changes, and files dropped from Explorer, Outlook or category/word buttons. Each handler except
' the Outlook drop first checks the DataContext type and does nothing if it is some other object.
' DataContextChanged moves the PropertyChanged subscription to the new view model so that
' TabHeaderText updates reach the parent TabItem header. OnVisualParentChanged gives the view
' model this view and its default words. Loaded copies the attached region configuration into the
' view model and then restores the list layout.
Imports Microsoft.Practices.Prism.Regions

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports ISH.Wpf.Controls

Public Class DocumentViewer
    Private m_TabItem As TabItem
    ''' <summary>
    ''' Set by the add-button DragEnter and read by its DragOver, so the effect decided when a drag
    ''' enters holds for the whole drag.
    ''' </summary>
    Private m_AllowDragDrop As Boolean = True

    ''' <summary>
    ''' Climbs the visual tree from the clicked element and matches lower-cased type names, so a
    ''' click inside a DataGridCell ("system.windows.controls.datagridcell") counts as a row, while
    ''' any ancestor whose type name contains "header" stops the search first.
    ''' </summary>
    Private Sub ListView_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        'If the doubleclick happened in the columns of the listview it should be ignored
        Dim src As Object = e.OriginalSource

        Dim pressedOnRow As Boolean = False
        While Not (src Is Nothing)
            If (src.GetType().ToString().ToLower() Like "*header*") Then
                Exit While
            ElseIf (src.GetType().ToString().ToLower() Like "*datagridcell*") Then
                pressedOnRow = True
                Exit While
            End If
            src = VisualTreeHelper.GetParent(src)
        End While

        ' A document opens only if a row was hit and at least one item is selected.
        If (pressedOnRow AndAlso lstListView.SelectedItems.Count > 0) Then
            ISH.LogHandler.LogInfo(GetType(DocumentViewer), "Opening Document")
            If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
                With DirectCast(Me.DataContext, DocumentViewerViewModel)
                    .OnOpenDocument()
                End With
            End If
        End If


    End Sub

    Private Sub cmbSelectedView_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' Both lists are checked because the event can fire before these elements exist.
        If Me.lstBlockView IsNot Nothing AndAlso Me.lstListView IsNot Nothing Then
            Dim viewMode As String = "list"
            ' Only an item named "blockview", in any letter case, selects block mode; any other
            ' item gives "list", and the chosen mode is stored as ViewMode.
            If CType(cmbSelectedView.SelectedItem, ComboBoxItem).Name.ToLower = "blockview" Then
                lstBlockView.Visibility = System.Windows.Visibility.Visible
                lstListView.Visibility = System.Windows.Visibility.Collapsed
                viewMode = "block"
            Else
                lstBlockView.Visibility = System.Windows.Visibility.Collapsed
                lstListView.Visibility = System.Windows.Visibility.Visible
            End If

            If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
                With DirectCast(Me.DataContext, DocumentViewerViewModel)
                    .ViewMode = viewMode
                End With
            End If
        End If
    End Sub

    Private Sub cmdAddDocument_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles cmdAddDocument.DragOver
        If m_AllowDragDrop = True Then
            e.Effects = DragDropEffects.Link
        Else
            e.Effects = DragDropEffects.None
        End If
        ' Handled stops further routing, so DragOver effects from elsewhere do not override this
        ' choice.
        e.Handled = True
    End Sub

    Private Sub cmdAddDocument_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles cmdAddDocument.DragEnter
        Dim formats() = e.Data.GetFormats

        ' Reset on every enter so a previous drag's permission does not carry over.
        m_AllowDragDrop = False

        ' Link is offered only when the add command can run and the data has Explorer files
        ' (FileDrop) or Outlook items (FileGroupDescriptor).
        If (TypeOf Me.DataContext Is DocumentViewerViewModel AndAlso DirectCast(Me.DataContext, DocumentViewerViewModel).AddDocumentCommand.CanExecute(Nothing)) Then

            If (formats.Contains("FileDrop") OrElse
                formats.Contains("FileGroupDescriptor")) Then

                e.Effects = DragDropEffects.Link
                m_AllowDragDrop = True
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub cmdAddDocument_Drop(ByVal sender As Object, ByVal e As DragEventArgs) Handles cmdAddDocument.Drop
        Dim formats() = e.Data.GetFormats

        ' FileDrop is tested first, so data that offers both formats takes the Explorer path.
        If formats.Contains("FileDrop") Then
            'Es wurden Dateien aus dem Explorer reingezogen

            Dim formData As String() = e.Data.GetData("FileDrop")
            ' Sorting by path fixes the order in which the documents are added.
            Array.Sort(formData)

            ' After the user confirms, each path is passed to AddDocumentCommand on its own.
            If MsgBoxResult.Yes = MsgBox("Wollen Sie die Dateien als Dokumente hinzufügen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Dokumente hinzufügen...") Then

                If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
                    Dim vm As DocumentViewerViewModel = DirectCast(Me.DataContext, DocumentViewerViewModel)

                    For Each file As String In formData
                        vm.AddDocumentCommand.Execute(file)
                    Next
                End If
            End If

        ElseIf formats.Contains("FileGroupDescriptor") Then
            'Drag&Drop aus Outlook

            Dim dataObject As ISH.DragDrop.OutlookDataObject = New ISH.DragDrop.OutlookDataObject(e.Data)
            ' The descriptor supplies the file names, and each one's contents are fetched with the
            ' same index.
            Dim filenames As String() = dataObject.GetData("FileGroupDescriptor")
            Dim vm As DocumentViewerViewModel = Me.DataContext

            For fileindex As Integer = 0 To filenames.Length - 1
                Dim filestream As IO.MemoryStream = dataObject.GetData("FileContents", fileindex)
                If filestream IsNot Nothing Then
                    'copy the file to the temp folder so we can work with it
                    Dim destPath As String = IO.Path.Combine(ISH.Utilites.Info.TempFolder, Guid.NewGuid.ToString)
                    Dim destFile As String = IO.Path.Combine(destPath, IO.Path.GetFileName(filenames(fileindex)))
                    ' The file is written only if its resolved parent folder equals destPath; for
                    ' "a.pdf" the parent is destPath, and an item that fails the test is skipped.
                    If String.Equals(IO.Path.GetDirectoryName(IO.Path.GetFullPath(destFile)), IO.Path.GetFullPath(destPath), StringComparison.OrdinalIgnoreCase) Then
                        IO.Directory.CreateDirectory(destPath)
                        ' VB arrays take an upper bound, so a 10-byte stream gives buffer(9),
                        ' which has 10 elements.
                        Dim buffer(CInt(filestream.Length - 1)) As Byte
                        filestream.Read(buffer, 0, CInt(filestream.Length))
                        IO.File.WriteAllBytes(destFile, buffer)
                        vm.AddDocumentCommand.Execute(destFile)
                        ' The temp file and folder are deleted as soon as Execute returns, so the
                        ' command must have finished reading the file by then.
                        IO.File.Delete(destFile)
                        IO.Directory.Delete(destPath)
                    End If
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' The handler is moved from the old view model to the new one, so only the current view model
    ''' can change the tab header.
    ''' </summary>
    Private Sub DocumentViewer_DataContextChanged(sender As Object, e As Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If (TypeOf e.OldValue Is DocumentViewerViewModel) Then
            RemoveHandler DirectCast(e.OldValue, DocumentViewerViewModel).PropertyChanged, AddressOf ViewModelPropertyChanged
        End If
        If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
            AddHandler DirectCast(Me.DataContext, DocumentViewerViewModel).PropertyChanged, AddressOf ViewModelPropertyChanged
            OnTabTextChanged("OnDataContextChanged")
        End If
    End Sub

    Private Sub DocumentViewer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
            Dim vm As DocumentViewerViewModel = Me.DataContext
            ' The region settings must reach the view model before LoadView uses them.
            vm.FilterCatConfig = DependencyObjectHelper.GetAttachedPropertyValue(Me, TORRANORRegionManager.RegionConfigProperty)
            vm.FilterWordConfig = DependencyObjectHelper.GetAttachedPropertyValue(Me, TORRANORRegionManager.RegionConfig2Property)
            vm.LoadView(lstListView)
            If ISH.PropertyService.Get("RKVView.DocumentViewer.StartWithBlockView", False) Then
                ' Setting the index raises cmbSelectedView_SelectionChanged, which sets visibility
                ' and ViewMode from the name of the chosen item.
                cmbSelectedView.SelectedIndex = 0
            End If
            OnTabTextChanged("OnLoaded")
        End If
    End Sub

    ''' <summary>
    ''' Runs each time the control gets or loses a visual parent, which is also when Parent may
    ''' become a TabItem.
    ''' </summary>
    Protected Overrides Sub OnVisualParentChanged(oldParent As Windows.DependencyObject)
        MyBase.OnVisualParentChanged(oldParent)

        If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
            With DirectCast(Me.DataContext, DocumentViewerViewModel)
                .View = Me
                .FillDefaultDocumentWords()
            End With
        End If
    End Sub

    Private Sub cmdSaveView_Click_1(sender As Object, e As RoutedEventArgs)
        If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
            DirectCast(Me.DataContext, DocumentViewerViewModel).SaveView(lstListView)
        End If
    End Sub

    Private Sub lstListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstListView.SelectionChanged
        If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
            With DirectCast(Me.DataContext, DocumentViewerViewModel)
                If lstListView.SelectedItems IsNot Nothing AndAlso lstListView.SelectedItems.Count > 0 Then
                    ' The selection is copied into a new array, and an empty selection is passed
                    ' as Nothing, not as an empty array.
                    .SelectedItems = lstListView.SelectedItems.Cast(Of Object).ToArray
                Else
                    .SelectedItems = Nothing
                End If
            End With
        End If
    End Sub

    Private Sub ViewModelPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' The property name is compared case-insensitively, and only TabHeaderText updates the
        ' header.
        If e.PropertyName.ToLower = "TabHeaderText".ToLower Then
            OnTabTextChanged("OnPropertyChanged")
        End If
    End Sub

    Private Sub OnTabTextChanged(ByVal senderInfo As String)
        ' The header is set only when the direct logical parent is a TabItem, otherwise the call
        ' does nothing.
        If TypeOf Me.DataContext Is DocumentViewerViewModel AndAlso Me.Parent IsNot Nothing AndAlso TypeOf Me.Parent Is TabItem Then
            DirectCast(Me.Parent, TabItem).Header = DirectCast(Me.DataContext, DocumentViewerViewModel).TabHeaderText
        End If
    End Sub

    Private Sub cmdConfigRegion_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim regiomName As String = RegionManager.GetRegionName(Me)
        Catch ex As Exception

        End Try

    End Sub
    Private Sub cmdAddDocWithWordCat_DragEnter(sender As System.Object, e As System.Windows.DragEventArgs)
        Dim formats() = e.Data.GetFormats

        ' Only Explorer files are accepted, and the effect is left as it was for other data.
        If formats.Contains("FileDrop") = True Then
            e.Effects = DragDropEffects.Link
        End If
    End Sub

    ''' <summary>
    ''' Files dropped on a category/word button are added with that button's Tag, which must be a
    ''' DocumentWord.
    ''' </summary>
    Private Sub cmdAddDocWithWordCat_Drop(sender As System.Object, e As System.Windows.DragEventArgs)
        Dim formats() = e.Data.GetFormats

        If formats.Contains("FileDrop") = True Then
            Dim formData As String() = e.Data.GetData("FileDrop")

            If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
                Dim vm As DocumentViewerViewModel = DirectCast(Me.DataContext, DocumentViewerViewModel)


                For Each file As String In formData
                    ' Each file gets its own DocumentWord with the category and word of the button's
                    ' Tag, so the Tag keeps no file for a later click.
                    Dim docWord As DocumentWord = DirectCast(sender, Button).Tag
                    vm.AddDocumentCommand.Execute(New DocumentWord With {.CategoryId = docWord.CategoryId, .Category = docWord.Category, .WordId = docWord.WordId, .Word = docWord.Word, .File = file})
                Next
            End If
        End If
    End Sub

    Private Sub cmdAddDocWithWordCat_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If (TypeOf Me.DataContext Is DocumentViewerViewModel) Then
            Dim vm As DocumentViewerViewModel = DirectCast(Me.DataContext, DocumentViewerViewModel)
            Dim docWord As DocumentWord = DirectCast(sender, Button).Tag
            ' A click passes the Tag object itself, while a drop builds a new DocumentWord for
            ' each file.
            vm.AddDocumentCommand.Execute(docWord)
        End If
    End Sub
    Private Sub chkQueryDocumentsFromSubElements_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' IsChecked is a nullable Boolean, and If treats Nothing as False, so an indeterminate box
        ' hides the element-name column.
        colElementName.Visibility = If(chkQueryDocumentsFromSubElements.IsChecked, Visibility.Visible, Visibility.Collapsed)
    End Sub
End Class
