' Drives a WPF assignment grid whose columns and rows come from a set of pluggable adapters
' resolved from the Unity container. Selecting an adapter moves the FilterChanged subscription to
' it, copies its fixed column count and rebuilds the grid. The rebuilt grid has read-only
' descriptive columns from LeftData, one editable column per RightData row, and MatrixData as the
' row source. Filter changes from the active adapter reload only the data view, not the columns.
' Bulk edits work on SelectedCells, which the view pushes in, and saving is handed entirely to the
' active adapter.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports ISH
Imports ISH.Wpf.Controls
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity

Public Class MatrixAssignViewModel
    Inherits ViewModelBase

#Region "Fields"

    ''' <summary>
    ''' Filled once in the constructor in a fixed order; the entry at index 0 becomes the initial
    ''' selection.
    ''' </summary>
    Private m_Adapters As New List(Of IMatrixAssignAdapter)
    ''' <summary>
    ''' Der aktuell ausgewählte Adapter
    ''' </summary>
    Private m_Adapter As IMatrixAssignAdapter

    ''' <summary>
    ''' Die Spalten für das Zuordnungsdatagrid
    ''' </summary>
    Private m_Columns As New ObjectModel.ObservableCollection(Of DataGridColumn)

    ''' <summary>
    ''' Daten für das Zuordnungsdatagrid
    ''' </summary>
    Private m_MatrixData As DataView

    ''' <summary>
    ''' Anzahl fixer Spalten im Zuordnungsdatagrid (Spalten bei denen ausgewählt wird was zugeordnet wird)
    ''' </summary>
    Private m_FixedColumnCount As Integer

    ''' <summary>
    ''' Die aktuell ausgewählten Zellen im Zuordnungsdatagroid
    ''' </summary>
    Private m_SelectedCells As IList(Of DataGridCellInfo)

#End Region

#Region "Properties"


    ''' <summary>
    ''' Liste von IMatrixAssignAdaptern 
    ''' </summary>
    Public ReadOnly Property MatrixAdapter As List(Of IMatrixAssignAdapter)
        Get
            Return m_Adapters
        End Get
    End Property

    ''' <summary>
    ''' Der aktuell ausgewählte Adapter
    ''' </summary>
    Public Property SelectedAdapter As IMatrixAssignAdapter
        Get
            Return m_Adapter
        End Get
        Set(value As IMatrixAssignAdapter)
            ' Detach from the previous adapter before switching, otherwise its filter changes
            ' would keep replacing MatrixData while another adapter is shown.
            If m_Adapter IsNot Nothing Then
                RemoveHandler m_Adapter.FilterChanged, AddressOf AdapterFilterChanged
            End If
            m_Adapter = value

            If m_Adapter IsNot Nothing Then
                AddHandler m_Adapter.FilterChanged, AddressOf AdapterFilterChanged
                ' Set before the rebuild so the view sees a fixed column count that matches the
                ' columns LoadMatrixData is about to create.
                FixedColumnCount = m_Adapter.FixedColumnCount
                LoadMatrixData()
            Else
                ' With no adapter only the data and fixed count are cleared; the Columns
                ' collection keeps whatever the last adapter built.
                FixedColumnCount = 0
                MatrixData = Nothing
            End If
            OnPropertyChanged("SelectedAdapter")
        End Set
    End Property

    ''' <summary>
    ''' Die Spalten für das Zuordnungsdatagrid
    ''' </summary>
    Public Property Columns As ObjectModel.ObservableCollection(Of DataGridColumn)
        Get
            Return m_Columns
        End Get
        Set(value As ObjectModel.ObservableCollection(Of DataGridColumn))
            ' Replacing the whole collection is announced here, whereas LoadMatrixData clears and
            ' refills the existing instance and raises the notification itself.
            m_Columns = value
            OnPropertyChanged("Columns")
        End Set
    End Property

    ''' <summary>
    ''' Daten für das Zuordnungsdatagrid
    ''' </summary>
    Public Property MatrixData As DataView
        Get
            Return m_MatrixData
        End Get
        Set(value As DataView)
            m_MatrixData = value
            OnPropertyChanged("MatrixData")
        End Set
    End Property

    ''' <summary>
    ''' Anzahl fixer Spalten im Zuordnungsdatagrid (Spalten bei denen ausgewählt wird was zugeordnet wird)
    ''' </summary>
    Public Property FixedColumnCount As Integer
        Get
            Return m_FixedColumnCount
        End Get
        Set(ByVal value As Integer)
            m_FixedColumnCount = value
            OnPropertyChanged("FixedColumnCount")
        End Set
    End Property

    ''' <summary>
    ''' Die aktuell ausgewählten Zellen im Zuordnungsdatagroid
    ''' </summary>
    Public Property SelectedCells As IList(Of DataGridCellInfo)
        Get
            Return m_SelectedCells
        End Get
        Set(value As IList(Of DataGridCellInfo))
            ' Raises no change notification; the value is only read by SetUnsetCellValues.
            m_SelectedCells = value
        End Set
    End Property

#End Region

#Region "Commands"

    Private m_CommandSave As DelegateCommand(Of Object)

    ''' <summary>
    ''' Zuordnung speichern
    ''' </summary>
    Public ReadOnly Property CommandSave As DelegateCommand(Of Object)
        Get
            Return m_CommandSave
        End Get
    End Property

    Private m_CommandCancel As DelegateCommand(Of Object)

    ''' <summary>
    ''' Zuordnung verwerfen
    ''' </summary>
    Public ReadOnly Property CommandCancel As DelegateCommand(Of Object)
        Get
            Return m_CommandCancel
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds the adapter list, selects the first adapter, which already builds the grid, and only
    ''' then creates the commands.
    ''' </summary>
    Sub New(container As Unity.IUnityContainer, appSpace As ApplicationSpace, eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        Try

            ' Each adapter type is looked up by assembly-qualified name at runtime; any exception
            ' in this block skips the remaining adapters, the initial selection and the command
            ' setup below, leaving the commands unset.
            m_Adapters.Add(DirectCast(m_Container.Resolve(System.Type.GetType("TORRANOR.Module.WI.WIQualificationsMatrixAssignAdapter, TORRANOR.Module.WI")), IMatrixAssignAdapter))
            m_Adapters.Add(DirectCast(m_Container.Resolve(System.Type.GetType("TORRANOR.Module.WI.WIMTRangeMatrixAssignAdapter, TORRANOR.Module.WI")), IMatrixAssignAdapter))
            m_Adapters.Add(DirectCast(m_Container.Resolve(System.Type.GetType("TORRANOR.Module.WI.WIPMDocRequiredAssignAdapter, TORRANOR.Module.WI")), IMatrixAssignAdapter))
            m_Adapters.Add(DirectCast(m_Container.Resolve(System.Type.GetType("TORRANOR.Module.WI.WIMilestoneMatrixAssignAdapter, TORRANOR.Module.WI")), IMatrixAssignAdapter))
            m_Adapters.Add(DirectCast(m_Container.Resolve(System.Type.GetType("TORRANOR.Module.Common.TemplateElementOptionsMatrixAssignAdapter, TORRANOR.Module.Common")), IMatrixAssignAdapter))
            ' Assigning through the property rather than the field runs the event hookup and the
            ' initial grid build.
            SelectedAdapter = m_Adapters(0)

            'Commands
            m_CommandSave = New DelegateCommand(Of Object)(AddressOf OnSave)
            m_CommandCancel = New DelegateCommand(Of Object)(AddressOf OnCancel)

        Catch ex As Exception
            LogHandler.ShowError(GetType(MatrixAssignViewModel), "Fehler beim Laden der Dokumentenübersicht.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for the active adapter's FilterChanged; it uses the adapter passed in and only swaps
    ''' MatrixData, leaving the columns built from RightData as they are.
    ''' </summary>
    Public Sub AdapterFilterChanged(adapter As IMatrixAssignAdapter, filterValue As Object)
        Try
            'Daten nochmals laden
            MatrixData = adapter.MatrixData.DefaultView
        Catch ex As Exception
            LogHandler.ShowError(GetType(MatrixAssignViewModel), "Fehler beim Ändern des Filters.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds every grid column for m_Adapter, which must not be Nothing; SelectedAdapter only
    ''' calls it after that check.
    ''' </summary>
    Private Sub LoadMatrixData()
        m_Columns.Clear()

        Dim LeftData As DataView = m_Adapter.LeftData.DefaultView

        Dim defaultBackgroundColor As Windows.Media.Color = Windows.Media.Color.FromRgb(212, 235, 247)
        Dim assignBackgroundColor As Windows.Media.Color = Windows.Media.Color.FromRgb(255, 230, 153)

        ' Only LeftData columns with a non-empty caption become grid columns; uncaptioned ones
        ' stay in the data but are not displayed.
        For Each c As DataColumn In LeftData.Table.Columns

            If c.Caption <> String.Empty Then
                ' Descriptive columns use a header rotation of 0, type String and read-only, so
                ' AddColumn always turns them into text columns.
                AddColumn(c.ColumnName, c.Caption, c.ColumnName, 0, GetType(String), True, defaultBackgroundColor)
            End If
        Next

        'Spalten
        For rowIndex As Integer = 0 To m_Adapter.RightData.Rows.Count - 1
            ' Each RightData row describes one assignable column and must carry ColumnName and
            ' ColumnCaption fields. For example, three rows give three editable columns placed
            ' after the LeftData columns, each with a header rotated by 90.
            Dim rData As DataRow = m_Adapter.RightData.Rows(rowIndex)
            Dim cName As String = CType(rData("ColumnName"), String)
            ' The cell editor is chosen in AddColumn from the adapter's AssignEditType, or
            ' otherwise from AssignValueType.
            AddColumn(cName, CType(rData("ColumnCaption"), String), cName, 90, m_Adapter.AssignValueType, False, assignBackgroundColor)
        Next

        'Daten
        MatrixData = m_Adapter.MatrixData.DefaultView

        ' Columns was changed in place, so the notification is raised explicitly for the view to
        ' pick up the rebuilt set.
        OnPropertyChanged("Columns")
    End Sub

    ''' <summary>
    ''' Creates one grid column bound to dataField and stores name in its Name dependency property,
    ''' which SetUnsetCellValues reads back. It also gives the column a header style that rotates
    ''' the header by -rot degrees, fills it with the given color and draws black text.
    ''' </summary>
    Private Sub AddColumn(name As String, header As String, dataField As String, rot As Double, type As Type, [readOnly] As Boolean, color As Windows.Media.Color)
        Dim newColumn As DataGridColumn = Nothing

        Dim b As New Windows.Data.Binding(dataField)

        ' Editable columns use the adapter's AssignEditType when one is set; only the ComboBox
        ' edit type produces a column in this branch, listing ItemComboBoxData rows by their
        ' DISPLAY field and storing their VALUE field.
        If Not [readOnly] AndAlso m_Adapter?.AssignEditType IsNot Nothing Then
            If m_Adapter.AssignEditType = GetType(Windows.Controls.ComboBox) Then
                newColumn = New ExtendedComboBoxColumn
                DirectCast(newColumn, DataGridComboBoxColumn).SelectedValueBinding = b
                DirectCast(newColumn, ExtendedComboBoxColumn).VerticalAlignment = Windows.VerticalAlignment.Center
                DirectCast(newColumn, ExtendedComboBoxColumn).HorizontalAlignment = Windows.HorizontalAlignment.Center
                DirectCast(newColumn, DataGridComboBoxColumn).DisplayMemberPath = "DISPLAY"
                DirectCast(newColumn, DataGridComboBoxColumn).SelectedValuePath = "VALUE"
                DirectCast(newColumn, DataGridComboBoxColumn).ItemsSource = m_Adapter.ItemComboBoxData
            End If

        Else

            ' Otherwise the data type picks the column: String gives a left-aligned text column,
            ' Boolean a centred AutoCommitCheckBoxColumn.
            Select Case type

                Case GetType(String)
                    newColumn = New ExtendedTextBoxColumn
                    DirectCast(newColumn, DataGridBoundColumn).Binding = b
                    DirectCast(newColumn, ExtendedTextBoxColumn).VerticalAlignment = Windows.VerticalAlignment.Center
                    DirectCast(newColumn, ExtendedTextBoxColumn).HorizontalAlignment = Windows.HorizontalAlignment.Left

                Case GetType(Boolean)
                    newColumn = New AutoCommitCheckBoxColumn
                    DirectCast(newColumn, DataGridBoundColumn).Binding = b
                    DirectCast(newColumn, AutoCommitCheckBoxColumn).VerticalAlignment = Windows.VerticalAlignment.Center
                    DirectCast(newColumn, AutoCommitCheckBoxColumn).HorizontalAlignment = Windows.HorizontalAlignment.Center

            End Select

        End If


        ' LoadMatrixData passes the same string as name and dataField, so this name is also the
        ' DataRowView field that SetUnsetCellValues writes to.
        newColumn.SetValue(Windows.FrameworkElement.NameProperty, name)
        newColumn.Header = header
        newColumn.IsReadOnly = [readOnly]

        Dim headerStyle As New Windows.Style(GetType(ISH.Wpf.Controls.Primitives.DataGridColumnHeader))

        ' LayoutTransform, unlike RenderTransform, takes part in layout, so a rotated header grows
        ' taller instead of overlapping its neighbours; rot 90 becomes -90, so the text reads
        ' bottom-up.
        headerStyle.Setters.Add(New Windows.Setter(Windows.FrameworkElement.LayoutTransformProperty, New Windows.Media.RotateTransform(-rot)))
        headerStyle.Setters.Add(New Windows.Setter(Windows.Controls.Control.BackgroundProperty, New Windows.Media.SolidColorBrush(color)))
        headerStyle.Setters.Add(New Windows.Setter(Windows.Controls.Control.ForegroundProperty, New Windows.Media.SolidColorBrush(Windows.Media.Colors.Black)))

        newColumn.HeaderStyle = headerStyle

        Columns.Add(newColumn)
    End Sub

    ''' <summary>
    ''' Writes action into each selected cell whose column name starts with ASG_VALUE_; cells in
    ''' other columns, such as the read-only LeftData columns, are skipped, and nothing happens
    ''' while SelectedCells is Nothing.
    ''' </summary>
    Public Sub SetUnsetCellValues(action As Boolean)
        Try
            If SelectedCells IsNot Nothing Then
                For Each c As DataGridCellInfo In Me.SelectedCells
                    Dim cName As String = CType(c.Column.GetValue(Windows.FrameworkElement.NameProperty), String)
                    If cName.StartsWith("ASG_VALUE_") Then
                        CType(c.Item, DataRowView)(cName) = action
                    End If
                Next
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MatrixAssignViewModel), "Fehler beim Setzen der Zellwerte.", ex)
        End Try
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        Try
            Select Case e.Command.Name
                Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                    Dim test As Boolean = IsTemplateRegion
                Case "TORRANOR_ShowTemplates", "TORRANOR_EditTemplates"
                Case Else
            End Select

        Catch ex As Exception
            LogHandler.LogError(GetType(MatrixAssignViewModel), "OnCommandExecuted", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Persisting is left to the active adapter; any exception it throws is reported through
    ''' LogHandler.ShowError.
    ''' </summary>
    Private Sub OnSave(ByVal param As Object)
        Try
            m_Adapter.Save()
        Catch ex As Exception
            LogHandler.ShowError(GetType(MatrixAssignViewModel), "Fehler beim Speichern.", ex)
        End Try
    End Sub

    Private Sub OnCancel(ByVal param As Object)

    End Sub

#End Region


End Class
