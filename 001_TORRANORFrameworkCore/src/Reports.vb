Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Berichtsansicht einer Anwendung: die Auswahl der Elemente (ReportsViewModel.SelectedEntries)
''' über dem Reportsteuerelement (ReportsViewModel.ReportContent).
''' </summary>
Public Class Reports
    Inherits UserControl

    ''' <summary>
    ''' Holds the selection buttons and the list; at the end of the constructor it becomes the
    ''' Content of the expander, and HideAuswahl reaches that expander through m_Auswahl.Parent.
    ''' </summary>
    Private m_Auswahl As DockPanel

    Public Sub New(viewModel As ReportsViewModel)
        ' The view model is set as DataContext first, so the path-only bindings below
        ' ("CurrentElementText", "SelectedEntries", "SelectionListExpanded") resolve against it.
        DataContext = viewModel

        m_Auswahl = New DockPanel()
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal}
        buttons.Children.Add(New Button With {.Content = "Auswahl hinzufügen", .Command = viewModel.AddSelectionCommand})
        buttons.Children.Add(New Button With {.Content = "Auswahl entfernen", .Command = viewModel.RemoveSelectionCommand})
        Dim current As New TextBlock()
        current.SetBinding(TextBlock.TextProperty, "CurrentElementText")
        buttons.Children.Add(current)
        DockPanel.SetDock(buttons, Dock.Top)
        m_Auswahl.Children.Add(buttons)
        Dim list As New ListBox With {.DisplayMemberPath = "ElementName", .MaxHeight = 150}
        list.SetBinding(ItemsControl.ItemsSourceProperty, "SelectedEntries")
        ' OneWayToSource: a click in the list writes the entry to SelectedGridEntry, but setting
        ' SelectedGridEntry in the view model does not change what the list shows as selected.
        list.SetBinding(ListBox.SelectedItemProperty, New Binding("SelectedGridEntry") With {.Mode = BindingMode.OneWayToSource})
        m_Auswahl.Children.Add(list)
        Dim expander As New Expander With {.Header = "Auswahl", .Content = m_Auswahl}
        expander.SetBinding(Expander.IsExpandedProperty, "SelectionListExpanded")

        Dim root As New DockPanel()
        DockPanel.SetDock(expander, Dock.Top)
        root.Children.Add(expander)
        ' Without ReportContent the view shows only the selection; when present, the Windows Forms
        ' report control is the last child of the DockPanel and so fills the space below the
        ' expander.
        If viewModel.ReportContent IsNot Nothing Then
            root.Children.Add(New System.Windows.Forms.Integration.WindowsFormsHost With {.Child = viewModel.ReportContent})
        End If
        Content = root
    End Sub

    ''' <summary>
    ''' Blendet die Elementauswahl aus, wenn der Aufrufer die Parameter selbst setzt.
    ''' </summary>
    Public Sub HideAuswahl()
        ' Collapsing the expander rather than the panel hides the "Auswahl" header as well, so the
        ' report takes the whole view.
        CType(m_Auswahl.Parent, Expander).Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Creates the reports dialog; its view model reads "CallingModule" from the container.
    ''' </summary>
    Public Shared Function CreateReportWindow(title As String, container As IUnityContainer) As FDialog
        Return FDialog.CreateDialog(Of Reports)(title, container)
    End Function

    Public Shared Sub ShowReportWindow(title As String, container As IUnityContainer)
        CreateReportWindow(title, container).Show()
    End Sub

    ''' <summary>
    ''' Shows the report of that name for the calling module, with the given SQL parameters and
    ''' without the element selection.
    ''' </summary>
    Public Shared Sub RunReport(callingModule As String, title As String, reportName As String, sqlParameters As NameValueCollection, container As IUnityContainer)
        ' CallingModule is registered before CreateReportWindow because the view model reads it
        ' from the container while the dialog is built.
        container.RegisterInstance(Of String)(GlobalUnityInstances.CallingModule, callingModule)
        Try
            Dim dialog As FDialog = CreateReportWindow(title, container)
            Dim view As Reports = CType(dialog.UIPart, Reports)
            view.HideAuswahl()
            ' The report control is reached through the view model and cast to ucReports to get at
            ' its SQL parameters and report selection.
            Dim report As ISH.BLL.Reporting.ucReports = CType(CType(view.DataContext, ReportsViewModel).ReportContent, ISH.BLL.Reporting.ucReports)
            For Each key As String In sqlParameters.AllKeys
                ' Each key is copied; for a key added several times, the NameValueCollection
                ' indexer gives its values joined by commas.
                report.SQLParameters(key) = sqlParameters(key)
            Next
            report.SelectedReport = reportName
            dialog.Show()
            ' The parameters and the report name are already set when the dialog is shown, and
            ' RunReport is called after Show.
            report.RunReport()
        Finally
            ' In Finally, so CallingModule is reset to empty even when a step above throws, and
            ' later dialogs built from the same container do not inherit it.
            container.RegisterInstance(Of String)(GlobalUnityInstances.CallingModule, String.Empty)
        End Try
    End Sub

End Class
