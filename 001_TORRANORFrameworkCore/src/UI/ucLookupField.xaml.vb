' Lets the user pick values from a named lookup list for a bound text field, in one of two modes.
' In single mode the lookup button opens a modal window: selecting a grid row sets
' m_SelectedValue, and OK writes that VALUE into the bound data item or into the text box. In
' multi mode, Loaded and DataContextChanged build a checkable table from the stored
' semicolon-separated VALUE2 keys and show the checked rows in dgValues. The dialog edits that
' same table, and OK writes the checked keys back. The list is named by the binding path when a
' binding exists, otherwise by LookupName. With the parameterless constructor, data access depends
' on Loaded having resolved the application space and data source first.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc
Imports ISH.Wpf.Controls
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity

Namespace UI

Public Class ucLookupField

    ''' <summary>
    ''' Names the lookup list only when ValueBinding is unset; a binding's path takes precedence in
    ''' every query.
    ''' </summary>
    Private m_LookupName As String
    ''' <summary>
    ''' Chooses between single selection of one VALUE and multi selection of VALUE2 keys; it is read
    ''' in Loaded, DataContextChanged and the dialog, so set it before the control loads.
    ''' </summary>
    Private m_MultiSelect As Boolean = False

    ''' <summary>
    ''' Reads back the Binding on txtValue's Text; its Path.Path serves both as the lookup name and
    ''' as the column written on OK.
    ''' </summary>
    Public Property ValueBinding As System.Windows.Data.Binding
        Get
            Return txtValue.GetBindingExpression(TextBox.TextProperty)?.ParentBinding
        End Get
        Set(value As System.Windows.Data.Binding)
            ' Assigning Nothing is ignored, so an existing binding stays in place.
            If value IsNot Nothing Then
                txtValue.SetBinding(TextBox.TextProperty, value)
            End If
        End Set
    End Property

    Public Property LookupName As String
        Get
            Return m_LookupName
        End Get

        Set(value As String)
            m_LookupName = value
        End Set

    End Property

    Public Property MultiSelect As Boolean
        Get
            Return m_MultiSelect
        End Get
        Set(value As Boolean)
            m_MultiSelect = value
        End Set
    End Property

    ''' <summary>
    ''' These stay Nothing after the parameterless constructor until Loaded resolves them through
    ''' the region manager.
    ''' </summary>
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace
    Private m_RegionManager As TORRANORRegionManager

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(appSpace As ApplicationSpace, ds As ISHDataSource)
        InitializeComponent()
        m_ds = ds
        m_AppSpace = appSpace

    End Sub

    ''' <summary>
    ''' State shared by one open dialog: the chosen VALUE in single mode, the window that OK and
    ''' cancel close, the dialog grid that the manage button refreshes, and the lookup table behind
    ''' the grid and the filter.
    ''' </summary>
    Private m_SelectedValue As String
    Private m_Wnd As Window
    Private m_ListView As System.Windows.Controls.ListView
    Private m_DataGrid As ISH.Wpf.Controls.DataGrid
    Private m_ValueList As DataTable

    ''' <summary>
    ''' Builds the picker window in code: row 0 (auto height) holds the filter, row 1 the grid and
    ''' row 2 the buttons; ShowDialog blocks until a button handler closes the window.
    ''' </summary>
    Private Sub btnLookup_Click(sender As Object, e As RoutedEventArgs) Handles btnLookup.Click

        m_Wnd = New Window
        m_Wnd.Title = "Wert auswählen"
        m_Wnd.WindowStartupLocation = WindowStartupLocation.CenterScreen
        m_Wnd.Height = 500
        m_Wnd.Width = 400

        Dim grd As New Grid

        grd.RowDefinitions.Add(New RowDefinition())
        grd.RowDefinitions.Add(New RowDefinition())
        grd.RowDefinitions.Add(New RowDefinition())

        grd.RowDefinitions(0).Height = GridLength.Auto
        grd.RowDefinitions(2).Height = GridLength.Auto

        If MultiSelect = False Then
            ' Cleared on every open, so OK without a selection leaves the field unchanged.
            m_SelectedValue = Nothing
            If ValueBinding IsNot Nothing Then
                ' Single mode reloads the list on each open, replacing any table kept from an
                ' earlier dialog.
                m_ValueList = DBLayerITDoc.SelectLookupValuesDataView(m_ds, ValueBinding.Path.Path).Table
            Else
                m_ValueList = DBLayerITDoc.SelectLookupValuesDataView(m_ds, LookupName).Table
            End If
            ' Classic 
            Dim dgTmp As New ISH.Wpf.Controls.DataGrid
            dgTmp.CanUserAddRows = False
            dgTmp.CanUserDeleteRows = False
            dgTmp.AutoGenerateColumns = False

            ' SelectedValuePath makes SelectedValue the row's VALUE text, which
            ' ListView_SelectionChanged copies into m_SelectedValue.
            dgTmp.SelectedValuePath = "VALUE"
            AddHandler dgTmp.SelectionChanged, AddressOf ListView_SelectionChanged

            Dim cValue As New ExtendedTextBoxColumn
            cValue.IsReadOnly = True
            cValue.Binding = New System.Windows.Data.Binding("VALUE")
            cValue.Header = "Name"
            dgTmp.Columns.Add(cValue)

            dgTmp.ItemsSource = m_ValueList.DefaultView

            dgTmp.SetValue(Grid.RowProperty, 1)
            grd.Children.Add(dgTmp)

            m_DataGrid = dgTmp
        Else

            ' Reuses m_ValueList from Loaded or DataContextChanged when present, the same table
            ' behind dgValues, so checks made here show in the field at once.
            If m_ValueList Is Nothing Then
                If ValueBinding IsNot Nothing Then
                    m_ValueList = DBLayerITDoc.SelectLookupValuesMultiSelectTable(m_ds, ValueBinding.Path.Path)
                Else
                    m_ValueList = DBLayerITDoc.SelectLookupValuesMultiSelectTable(m_ds, LookupName)
                End If
            End If
            Dim dgTmp As New ISH.Wpf.Controls.DataGrid
            dgTmp.CanUserAddRows = False
            dgTmp.CanUserDeleteRows = False
            dgTmp.AutoGenerateColumns = False

            ' Checked is edited in place in m_ValueList; nothing reaches the bound field until OK
            ' joins the checked rows.
            Dim cCheck As New ISH.Wpf.Controls.DataGridCheckBoxColumn
            cCheck.Binding = New System.Windows.Data.Binding("Checked")

            Dim cValue2 As New ExtendedTextBoxColumn
            cValue2.IsReadOnly = True
            cValue2.Binding = New System.Windows.Data.Binding("VALUE2")
            cValue2.Header = "Nr"

            Dim cValue As New ExtendedTextBoxColumn
            cValue.IsReadOnly = True
            cValue.Binding = New System.Windows.Data.Binding("VALUE")
            cValue.Header = "Name"

            dgTmp.Columns.Add(cCheck)
            dgTmp.Columns.Add(cValue2)
            dgTmp.Columns.Add(cValue)

            dgTmp.ItemsSource = m_ValueList.DefaultView

            dgTmp.SetValue(Grid.RowProperty, 1)
            grd.Children.Add(dgTmp)

            m_DataGrid = dgTmp

        End If

        Dim sp As New StackPanel
        sp.Orientation = Orientation.Horizontal

        Dim btnOK = New Button()
        btnOK.Content = "OK"
        btnOK.Padding = New Thickness(10, 5, 10, 5)
        btnOK.Margin = New Thickness(5, 0, 0, 0)
        btnOK.VerticalContentAlignment = VerticalAlignment.Center

        Dim btnCancel = New Button()
        btnCancel.Padding = New Thickness(10, 5, 10, 5)
        btnCancel.Content = "Abbrechen"
        btnCancel.VerticalContentAlignment = VerticalAlignment.Center

        ' Both buttons share ButtonClick, which tells them apart only by caption, so changing the
        ' "OK" text here requires the same change there.
        AddHandler btnOK.Click, AddressOf ButtonClick
        AddHandler btnCancel.Click, AddressOf ButtonClick

        sp.Children.Add(btnCancel)
        sp.Children.Add(btnOK)

        sp.SetValue(Grid.RowProperty, 2)
        sp.Height = 30
        sp.HorizontalAlignment = HorizontalAlignment.Right
        sp.Margin = New Thickness(5)
        grd.Children.Add(sp)

        ' The manage button appears only when there is an application space and the
        ' ITDoc_ManageLookup command can execute; it shares row 2 but is left-aligned, while the
        ' OK/cancel panel is right-aligned.
        If m_AppSpace IsNot Nothing Then
            If m_AppSpace.CanCommandExecute("ITDoc_ManageLookup", Nothing) Then

                Dim btnVerwalten = New Button()

                AddHandler btnVerwalten.Click, AddressOf VerwButtonClick
                btnVerwalten.Height = 30
                btnVerwalten.Content = "Verwalten"
                btnVerwalten.Padding = New Thickness(10, 5, 10, 5)
                btnVerwalten.Margin = New Thickness(5, 0, 0, 0)
                btnVerwalten.HorizontalAlignment = HorizontalAlignment.Left
                btnVerwalten.SetValue(Grid.RowProperty, 2)
                grd.Children.Add(btnVerwalten)
            End If
        End If

        ' Neu 
        Dim dataViewFilter = New DataViewFilter()

        dataViewFilter.DataSource = m_ValueList.DefaultView

        grd.Children.Add(dataViewFilter)


        m_Wnd.Content = grd
        m_Wnd.ShowDialog()

    End Sub


    Private Sub txtFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        m_SelectedValue = CType(sender, TextBox).Text
    End Sub

    Private Sub txtFilter_GotFocus(sender As Object, e As RoutedEventArgs)
        m_SelectedValue = CType(sender, TextBox).Text
    End Sub


    ''' <summary>
    ''' Attached only to the single-select grid; SelectedValue is the row's VALUE column.
    ''' </summary>
    Private Sub ListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        m_SelectedValue = CType(sender, ISH.Wpf.Controls.DataGrid).SelectedValue
    End Sub

    Private Sub ButtonClick(sender As Object, e As EventArgs)
        ' Any button whose content is not "OK" simply closes the window without writing anything.
        If CType(sender, Button).Content = "OK" Then
            ' einzelwerte

            ' Achtung Binding bei Combobox unterscheidet sich von Binding Textfeld => siehe unten per Hand SetValue durchgeführt wird
            Dim b As System.Windows.Data.BindingExpression = txtValue.GetBindingExpression(TextBox.TextProperty)

            If MultiSelect = False Then
                If m_SelectedValue IsNot Nothing Then
                    If b IsNot Nothing AndAlso b.DataItem IsNot Nothing Then
                        ' Writes straight into the bound data item's column named by the binding
                        ' path; without a data item, the text box is set directly instead.
                        b.DataItem(ValueBinding.Path.Path) = m_SelectedValue
                    Else
                        txtValue.Text = m_SelectedValue
                    End If
                End If
                m_Wnd.Close()
            Else
                Dim s As String = ""

                ' Joins VALUE2 of the checked rows with semicolons, e.g. rows 3 and 7 checked give
                ' "3;7;" and TrimEnd yields "3;7"; no checked rows give an empty string, which
                ' still replaces the stored value.
                For Each _dataRowView As DataRow In m_ValueList.Select("Checked = 1")
                    s &= _dataRowView("VALUE2") & ";"
                Next

                s = s.TrimEnd(";"c)

                ' Without a binding or a bound data item, the multi selection is discarded; the
                ' text box is not used as a fallback here.
                If b IsNot Nothing Then
                    If b.DataItem IsNot Nothing Then
                        b.DataItem(ValueBinding.Path.Path) = s
                    End If

                End If
                m_Wnd.Close()

            End If
        Else
            m_Wnd.Close()
        End If

    End Sub

    ''' <summary>
    ''' Opens the lookup manager modally for the same lookup name, then reloads the list so that
    ''' edits made there appear in the open picker.
    ''' </summary>
    Private Sub VerwButtonClick(sender As Object, e As EventArgs)

        Dim dlgLookupMngr As New LookupManager(m_AppSpace, m_ds)

        If ValueBinding IsNot Nothing Then
            dlgLookupMngr.Path = ValueBinding.Path.Path
        Else
            dlgLookupMngr.Path = LookupName
        End If

        dlgLookupMngr.ShowDialog()

        dlgLookupMngr = Nothing

        If MultiSelect Then
            ' Multi mode carries the current checks across the reload by VALUE2 key, so a key
            ' deleted in the manager simply drops out.
            Dim checkedValues As New List(Of String)
            If m_ValueList IsNot Nothing Then
                For Each dr As DataRow In m_ValueList.Select("Checked = 1")
                    checkedValues.Add(dr("VALUE2").ToString)
                Next
            End If
            If ValueBinding IsNot Nothing Then
                m_ValueList = DBLayerITDoc.SelectLookupValuesMultiSelectTable(m_ds, ValueBinding.Path.Path)
            Else
                m_ValueList = DBLayerITDoc.SelectLookupValuesMultiSelectTable(m_ds, LookupName)
            End If
            For Each dr As DataRow In m_ValueList.Rows
                If checkedValues.Contains(dr("VALUE2").ToString) Then
                    dr("Checked") = True
                End If
            Next
            ' Accepts the restored checks, then gives dgValues a fresh filtered view and the
            ' dialog grid the default view of the new table, since both still pointed at the
            ' replaced one.
            m_ValueList.AcceptChanges()
            Me.dgValues.ItemsSource = New DataView(m_ValueList, "Checked <> 0", String.Empty, DataViewRowState.CurrentRows)
            m_DataGrid.ItemsSource = m_ValueList.DefaultView
        ElseIf ValueBinding IsNot Nothing Then
            m_DataGrid.ItemsSource = SelectLookupValuesDataView(m_ds, ValueBinding.Path.Path)
        Else
            m_DataGrid.ItemsSource = SelectLookupValuesDataView(m_ds, LookupName)
        End If

    End Sub

    ''' <summary>
    ''' Runs on every DataContext change once a data source exists; in multi mode it rebuilds the
    ''' checked table for the new row, discarding unsaved checks from the previous one.
    ''' </summary>
    Private Sub ucLookupField_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If m_ds Is Nothing OrElse Me.DataContext Is Nothing Then Exit Sub
        If MultiSelect = True Then
            txtValue.Visibility = Visibility.Collapsed
            Me.dgValues.Visibility = Visibility.Visible
            'bind eigenschaften laden
            If ValueBinding IsNot Nothing Then
                m_ValueList = DBLayerITDoc.SelectLookupValuesMultiSelectTable(m_ds, ValueBinding.Path.Path)
                ' The stored field holds VALUE2 keys separated by semicolons, e.g. "3;7" checks
                ' exactly the rows whose VALUE2 is "3" or "7"; an empty string checks nothing.
                Dim existingValues As String = Me.DataContext(ValueBinding.Path.Path).ToString
                If existingValues <> String.Empty Then
                    For Each dr As DataRow In m_ValueList.Rows
                        If Array.IndexOf(existingValues.Split(";"c), dr("VALUE2").ToString) >= 0 Then
                            dr("Checked") = True
                        End If
                    Next
                End If

                'Accept changes führt dazu, dass die daten als unverändert markiert werden, bzw. die permanentstate auf 0 gesetzt wird.
                'werden sie nach dem Accept changes geändert wird der permanentstate auf 1 gesetzt.
                'wird jetzt die dataview anhand dessen gefiltert, kann man die grid in ein und ausblenden
                m_ValueList.AcceptChanges()
                'dataview mit leistung statischer Filterung.
                Me.dgValues.ItemsSource = New DataView(m_ValueList, "Checked <> 0", String.Empty, DataViewRowState.CurrentRows)

            End If
        Else
            txtValue.Visibility = Visibility.Visible
            Me.dgValues.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub ucLookupField_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            ' Resolves services only outside the designer and only when neither was passed in; any
            ' exception in that lookup is swallowed, leaving m_AppSpace and m_ds Nothing.
            If (ComponentModel.DesignerProperties.GetIsInDesignMode(Me) = False) AndAlso (m_AppSpace Is Nothing) AndAlso (m_ds Is Nothing) Then

                If m_RegionManager Is Nothing Then
                    FindRegionManager()
                End If
                If Not m_RegionManager Is Nothing Then
                    m_AppSpace = m_RegionManager.AppSpace
                    m_ds = m_AppSpace.UnityContainer.Resolve(Of ISHDataSource)
                End If

            End If
        Catch ex As Exception

        End Try

        ' Repeats the DataContextChanged setup, because a DataContext set before loading was
        ' skipped there while m_ds was still Nothing.
        If MultiSelect = True Then
            txtValue.Visibility = Visibility.Collapsed
            Me.dgValues.Visibility = Visibility.Visible

            'bind eigenschaften laden
            If Me.DataContext IsNot Nothing Then
                If ValueBinding IsNot Nothing Then
                    m_ValueList = DBLayerITDoc.SelectLookupValuesMultiSelectTable(m_ds, ValueBinding.Path.Path)
                    Dim existingValues As String = Me.DataContext(ValueBinding.Path.Path).ToString
                    If existingValues <> String.Empty Then
                        For Each dr As DataRow In m_ValueList.Rows
                            If Array.IndexOf(existingValues.Split(";"c), dr("VALUE2").ToString) >= 0 Then
                                dr("Checked") = True
                            End If
                        Next
                    End If

                    'Accept changes führt dazu, dass die daten als unverändert markiert werden, bzw. die permanentstate auf 0 gesetzt wird.
                    'werden sie nach dem Accept changes geändert wird der permanentstate auf 1 gesetzt.
                    'wird jetzt die dataview anhand dessen gefiltert, kann man die grid in ein und ausblenden

                    m_ValueList.AcceptChanges()
                    'dataview mit leistung statischer Filterung.
                    Me.dgValues.ItemsSource = New DataView(m_ValueList, "Checked <> 0", String.Empty, DataViewRowState.CurrentRows)

                End If
            End If

        Else
            txtValue.Visibility = Visibility.Visible
            Me.dgValues.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Leaves m_RegionManager Nothing unless the found manager is a TORRANORRegionManager.
    ''' </summary>
    Private Sub FindRegionManager()

        ' The result is typed as IRegionManager and may be Nothing, which the TypeOf test also
        ' rejects.
        Dim myRegionManager As Microsoft.Practices.Prism.Regions.IRegionManager = TORRANORRegionManager.FindRegionManager(Me)
        If (TypeOf myRegionManager Is TORRANORRegionManager) Then
            m_RegionManager = CType(myRegionManager, TORRANORRegionManager)
        End If

    End Sub
End Class

End Namespace
