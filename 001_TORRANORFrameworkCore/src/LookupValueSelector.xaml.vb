' Wraps the combo box cmbEditMulti as a lookup picker. Its list comes from named lookup values
' and, in learning mode, also from the distinct values already stored in the bound field of the
' element named by HID. Checked items live in a nested ItemWrapperContext, which joins them with
' the delimiter into one string. The Value dependency property, the combo text and the bound
' source field are kept in step by change handlers guarded by m_SupressChange. Loaded must run
' first: it resolves the data source, attaches the Value and HID listeners, builds the list and
' replays the current values, while DBLayerLookup holds SQL helpers for the LOOKUP_VALUES table.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports ISH.LogHandler
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Imports RKVView.BLL.Models

Public Class LookupValueSelector

    ''' <summary>
    ''' Defaults to DBNull.Value, so Convert.ToString in OnValuePropertyChanged yields an empty
    ''' string until a real value arrives.
    ''' </summary>
    Public Shared ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(LookupValueSelector), New PropertyMetadata(DBNull.Value))
    Public Shared HIDProperty As DependencyProperty = DependencyProperty.Register("HID", GetType(String), GetType(LookupValueSelector))
    Public Shared LookUpIdProperty As DependencyProperty = DependencyProperty.Register("LookUpId", GetType(String), GetType(LookupValueSelector))
    Public Shared IsLearningProperty As DependencyProperty = DependencyProperty.Register("IsLearning", GetType(Boolean), GetType(LookupValueSelector), New PropertyMetadata(False))
    Private m_IsReadOnly As Boolean
    Private m_IsMultiSelect As Boolean
    Private m_LookUpId As String
    ''' <summary>
    ''' Handed to each ItemWrapperContext when it is created, so a later change only affects
    ''' contexts built afterwards.
    ''' </summary>
    Private m_Delimiter As String = ";"
    Private m_Context As ItemWrapperContext
    ''' <summary>
    ''' Raised while the control writes the combo text or the bound source itself, so the
    ''' TextChanged, SelectionChanged and Value notifications this causes do not start another
    ''' write.
    ''' </summary>
    Private m_SupressChange As Boolean
    ''' <summary>
    ''' Makes the full setup in Loaded run once; later Loaded events only reattach the listeners.
    ''' </summary>
    Private m_IsLoaded As Boolean
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace

    Public Property Value() As Object
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Object)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Property HID() As String
        Get
            Return CType(GetValue(HIDProperty), String)
        End Get
        Set(value As String)
            SetValue(HIDProperty, value)
        End Set
    End Property

    Public Property LookUpId() As String
        Get
            Return CType(GetValue(LookUpIdProperty), String)
        End Get
        Set(value As String)
            SetValue(LookUpIdProperty, value)
        End Set
    End Property

    Public Property IsLearning() As Boolean
        Get
            Return CType(GetValue(IsLearningProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(IsLearningProperty, value)
        End Set
    End Property

    Public Property IsReadOnly() As Boolean
        Get
            Return m_IsReadOnly
        End Get
        Set
            m_IsReadOnly = Value
            ' Pushed to the combo directly as well, because Loaded copies it only on the first
            ' load.
            cmbEditMulti.IsReadOnly = IsReadOnly
        End Set
    End Property

    Public Property IsMultiSelect() As Boolean
        Get
            Return m_IsMultiSelect
        End Get
        Set
            ' Read at first load to decide whether the item template is kept, and on every
            ' selection change.
            m_IsMultiSelect = Value
        End Set
    End Property

    Public Property Delimiter() As String
        Get
            Return m_Delimiter
        End Get
        Set(value As String)
            m_Delimiter = value
        End Set
    End Property

    Private Sub LookupValueSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' The one-time setup is skipped in the designer.
            If Not DesignerProperties.GetIsInDesignMode(Me) AndAlso Not m_IsLoaded Then
                m_IsLoaded = True
                Dim RegionManager = CType(TORRANORRegionManager.FindRegionManager(Me), TORRANORRegionManager)
                Dim projKVK = XMLProject.ActiveProject
                ' Inside a region the data source comes from the region manager's Unity container,
                ' otherwise from the active project's default data source; with neither, the
                ' exception below is reported through ShowError.
                If RegionManager IsNot Nothing OrElse projKVK?.DefaultDataSource IsNot Nothing Then
                    If RegionManager IsNot Nothing Then
                        m_AppSpace = RegionManager.AppSpace
                        m_ds = RegionManager.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()
                    Else
                        m_ds = projKVK.DefaultDataSource
                    End If

                    ' Value and HID are watched through property descriptors because their
                    ' registrations carry no change callback.
                    Dim descriptor = DependencyPropertyDescriptor.FromProperty(ValueProperty, GetType(LookupValueSelector))
                    If descriptor IsNot Nothing Then descriptor.AddValueChanged(Me, AddressOf OnValuePropertyChanged)

                    descriptor = DependencyPropertyDescriptor.FromProperty(HIDProperty, GetType(LookupValueSelector))
                    If descriptor IsNot Nothing Then descriptor.AddValueChanged(Me, AddressOf OnHIDChanged)


                    ' Without the template, items are shown through ItemWrapper.ToString, which is
                    ' their plain text.
                    If IsMultiSelect = False Then
                        cmbEditMulti.ItemTemplate = Nothing
                    End If

                    cmbEditMulti.IsReadOnly = IsReadOnly
                    ' Order matters: LoadValues creates m_Context, which the replayed
                    ' OnValuePropertyChanged needs to check the items matching the current Value.
                    LoadValues()
                    OnValuePropertyChanged(Me, EventArgs.Empty)
                    OnHIDChanged(Me, EventArgs.Empty)
                    If IsReadOnly Then
                        cmbEditMulti.ToolTip = "Zum löschen bitte ""zurück"" oder ""entfernen"" drücken."
                    End If
                Else
                    Throw New InvalidOperationException("Der Bereichsmanager konnte nicht gefunden werden.")
                End If
            ElseIf m_IsLoaded AndAlso m_ds IsNot Nothing Then
                ' Back in the visual tree: the handlers released at Unloaded are attached again and
                ' the changes missed meanwhile are replayed.
                DependencyPropertyDescriptor.FromProperty(ValueProperty, GetType(LookupValueSelector))?.AddValueChanged(Me, AddressOf OnValuePropertyChanged)
                DependencyPropertyDescriptor.FromProperty(HIDProperty, GetType(LookupValueSelector))?.AddValueChanged(Me, AddressOf OnHIDChanged)
                OnValuePropertyChanged(Me, EventArgs.Empty)
                OnHIDChanged(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            ShowError(Me.GetType(), System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The descriptors hold the control in a static table, so their handlers are released while it
    ''' is out of the visual tree.
    ''' </summary>
    Private Sub LookupValueSelector_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        DependencyPropertyDescriptor.FromProperty(ValueProperty, GetType(LookupValueSelector))?.RemoveValueChanged(Me, AddressOf OnValuePropertyChanged)
        DependencyPropertyDescriptor.FromProperty(HIDProperty, GetType(LookupValueSelector))?.RemoveValueChanged(Me, AddressOf OnHIDChanged)
    End Sub

    ''' <summary>
    ''' Adds every distinct value already stored in the field named by the Value binding path, for
    ''' the object type of the element found by HID, to m_Context as unchecked items. This only
    ''' happens with a non-empty HID and a binding whose data item exists, but in every case the
    ''' combo is finally pointed at m_Context.Items and refreshed.
    ''' </summary>
    Private Sub QueryExistingValues()
        Dim expression As BindingExpression = GetBindingExpression(ValueProperty)
        Dim binding As Binding = BindingOperations.GetBinding(Me, ValueProperty)


        If m_Context Is Nothing Then m_Context = New ItemWrapperContext(Delimiter)
        If HID <> String.Empty Then
            If expression IsNot Nothing AndAlso expression.DataItem IsNot Nothing Then

                Dim path As String = binding.Path.Path

                Dim RegionManager = CType(TORRANORRegionManager.FindRegionManager(Me), TORRANORRegionManager)

                If RegionManager IsNot Nothing AndAlso path IsNot Nothing Then
                    Dim ds = RegionManager.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()
                    Dim element = DataElements.SelectElement(ds, New HID(HID), "")

                    Dim ot = RegionManager.AppSpace.ObjectTypes(element.TypeId)
                    For Each field As ObjectTypeFieldDefinition In ot.Fields.Values
                        ' Path and field name are compared ignoring case, so a path "status"
                        ' matches a field "Status".
                        If field.Name.ToLower = path.ToLower Then
                            Dim dt = DataElements.SelectDistinctFieldValues(ds, RegionManager.AppSpace, element.TypeId, field.Name)

                            Dim found As Boolean = False
                            For Each row As DataRow In dt.Rows

                                ' Reset for each row; a stored value "Red" is skipped when the
                                ' list already holds "red", and only the first column of each row
                                ' is read.
                                found = False
                                For Each item In m_Context.Items
                                    If (row(0).ToString.ToLower = item.Text.ToLower) Then
                                        found = True
                                        Exit For
                                    End If
                                Next

                                If found = False Then
                                    ' New values come unchecked and after the sorted lookup items,
                                    ' in the order the query returns them.
                                    m_Context.Add(False, row(0).ToString)
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If

        cmbEditMulti.ItemsSource = m_Context.Items
        cmbEditMulti.Items.Refresh()
    End Sub

    Private Sub OnHIDChanged(sender As Object, e As EventArgs)
        ' Only in learning mode; otherwise a new HID leaves the list as loaded.
        If IsLearning Then QueryExistingValues()
    End Sub

    ''' <summary>
    ''' Rebuilds m_Context from the lookup values named by LookUpId, all unchecked. An unset or
    ''' empty LookUpId (VB compares Nothing as equal to "") leaves m_Context untouched.
    ''' </summary>
    Private Sub LoadValues()
        If LookUpId <> String.Empty Then
            Dim dtTable As DataTable = Nothing

            Dim RegionManager = CType(TORRANORRegionManager.FindRegionManager(Me), TORRANORRegionManager)

            ' The lookup is scoped to the application space id only when a region manager with a
            ' non-empty space id exists; otherwise Nothing is passed.
            If RegionManager IsNot Nothing AndAlso RegionManager.AppSpace IsNot Nothing AndAlso RegionManager.AppSpace.Id <> Guid.Empty Then
                dtTable = DataLookup.SelectLookupValues(m_ds, LookUpId, RegionManager.AppSpace.Id)
            Else
                dtTable = DataLookup.SelectLookupValues(m_ds, LookUpId, Nothing)
            End If

            ' Sorted by the text of VALUE with the default culture-aware comparison, so "10" comes
            ' before "9".
            Dim sortedRows = (
            From row As DataRow In dtTable.Rows
            Select row
            Order By row.Item("VALUE").ToString())

            m_Context = New ItemWrapperContext(Delimiter)
            For Each rowData In sortedRows
                m_Context.Add(False, rowData.Item("VALUE").ToString())
            Next

            cmbEditMulti.ItemsSource = m_Context.Items
            ' Ticking an item then rewrites the combo text with the joined checked texts.
            AddHandler m_Context.ValueChanged, AddressOf OnContextValueChanged
        End If
    End Sub

    Private Sub OnContextValueChanged(sender As Object, e As EventArgs)
        cmbEditMulti.Text = m_Context.Value
    End Sub

    Private Sub cmbEditMulti_KeyDown(sender As Object, e As KeyEventArgs) Handles cmbEditMulti.PreviewKeyDown
        ' In read-only mode Backspace or Delete reset the checks by assigning an empty value and
        ' empty the text.
        If cmbEditMulti.IsReadOnly AndAlso (e.Key = Key.Back Or e.Key = Key.Delete) Then
            If m_Context IsNot Nothing Then m_Context.Value = ""
            cmbEditMulti.Text = ""
        End If
    End Sub

    Private Sub cmbEditMulti_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cmbEditMulti.SelectionChanged
        ' In multi-select mode a pick must not replace the text with a single item, so the
        ' selection is cleared at once and the guard stops this handler from re-entering for that
        ' change.
        If Not m_SupressChange AndAlso IsMultiSelect Then
            m_SupressChange = True
            cmbEditMulti.SelectedItem = Nothing
            m_SupressChange = False
            ' Deferred through the dispatcher so the joined text is written after the combo has
            ' finished its own text update for the selection.
            Dispatcher.BeginInvoke(New Action(AddressOf SetText), New Object(-1) {})
        End If
    End Sub

    Private Sub SetText()
        ' Guarded, so this restored text is not written back to the source; ticks reach the source
        ' through the unguarded OnContextValueChanged path.
        m_SupressChange = True
        cmbEditMulti.Text = m_Context.Value
        m_SupressChange = False
    End Sub

    Private Sub cmbEditMulti_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' User edits and item ticks reach the bound source here, unless the control itself is
        ' writing the text.
        If Not m_SupressChange Then SetValueProperty(cmbEditMulti.Text)
    End Sub

    ''' <summary>
    ''' Runs on each Value change and once after load. In learning mode it first gathers the stored
    ''' values, then checks the items matching Value and shows Value as text. A Value change echoed
    ''' while SetValueProperty holds the guard is ignored.
    ''' </summary>
    Public Sub OnValuePropertyChanged(sender As Object, e As EventArgs)
        Try
            If Not m_SupressChange AndAlso IsLearning Then QueryExistingValues()

            If Not m_SupressChange AndAlso m_Context IsNot Nothing Then
                ' With delimiter ";" a Value of "A; b" checks items "a" and "B", since parts are
                ' trimmed and compared ignoring case.
                m_Context.Value = Convert.ToString(Value)
                m_SupressChange = True
                cmbEditMulti.Text = Convert.ToString(Value)
                m_SupressChange = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes the text into the data item by late binding to its default indexer, keyed by the
    ''' binding path, instead of going through the binding; nothing is written without a binding and
    ''' a data item.
    ''' </summary>
    Private Sub SetValueProperty(value As String)
        m_SupressChange = True

        Dim expression As BindingExpression = GetBindingExpression(ValueProperty)
        Dim binding As Binding = BindingOperations.GetBinding(Me, ValueProperty)

        If expression IsNot Nothing AndAlso expression.DataItem IsNot Nothing Then
            expression.DataItem(binding.Path.Path) = value
        End If

        m_SupressChange = False
    End Sub

    ''' <summary>
    ''' Holds the selectable items and converts their check states to and from one delimited string;
    ''' each item reports its ticks back here, so the context can raise ValueChanged.
    ''' </summary>
    Public Class ItemWrapperContext
        Public Property Items As List(Of ItemWrapper) = New List(Of ItemWrapper)()
        Public Event ValueChanged As EventHandler
        Private m_SupressChange As Boolean
        Private m_Delimiter As String = ";"

        Public Property Value() As String
            Get
                Dim result As String = ""

                For Each item In Items
                    If item.IsChecked Then
                        ' Items "A" (checked), "B" and "C" (checked) with ";" build "A;C;", and
                        ' the trailing delimiter is cut off below to give "A;C"; with none checked
                        ' the result stays empty.
                        result = String.Concat(result, item.Text, m_Delimiter)
                    End If
                Next

                If result <> String.Empty Then
                    result = result.Substring(0, result.Length - m_Delimiter.Length)
                End If

                Return result
            End Get

            Set(value As String)
                ' Keeps the unticking and reticking below from raising ValueChanged once per item;
                ' setting Value raises no ValueChanged at all.
                m_SupressChange = True
                ' Splits on the first character of the delimiter only; the trimming below removes
                ' spaces that a longer delimiter such as ", " leaves behind.
                Dim values As String() = value.Split(CChar(m_Delimiter))

                For Each item In Items
                    item.IsChecked = False
                Next

                For Each item In values
                    Dim val = item.ToLower.Trim()
                    ' Every item whose text matches is checked, so duplicate texts are all ticked.
                    For Each it In Items
                        If it.Text.ToLower.Trim() = val Then
                            it.IsChecked = True
                        End If
                    Next
                Next
                m_SupressChange = False
            End Set
        End Property

        Public Sub New(delimiter As String)
            m_Delimiter = delimiter
        End Sub

        Public Sub Add(isChecked As Boolean, text As String)
            Dim item As ItemWrapper = New ItemWrapper(isChecked, text, Me)
            Items.Add(item)
        End Sub

        ''' <summary>
        ''' Called by an item on every IsChecked set, even when the value did not change.
        ''' </summary>
        Public Sub ItemCheckChanged(item As ItemWrapper)
            If Not m_SupressChange Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' A checkable text entry shown in the combo; the constructor sets its fields directly, so
    ''' initial states raise no notifications.
    ''' </summary>
    Public Class ItemWrapper
        Implements ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Private m_IsChecked As Boolean

        Public Property IsChecked() As Boolean
            Get
                Return m_IsChecked
            End Get
            Set
                m_IsChecked = Value
                ' The context hears of the change before PropertyChanged is raised for the item.
                m_Context.ItemCheckChanged(Me)
                OnPropChanged("IsChecked")
            End Set
        End Property

        Private m_Text As String

        Public Property Text() As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value
                OnPropChanged("Text")
            End Set
        End Property

        Private m_Context As ItemWrapperContext

        Public Sub New(isChecked As Boolean, text As String, context As ItemWrapperContext)
            m_IsChecked = isChecked
            m_Text = text
            m_Context = context
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function

        Private Sub OnPropChanged(prop As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
        End Sub
    End Class
End Class

Public Class DBLayerLookup
    Public Shared Function SelectLookupValues(ds As ISHDataSource, name As String) As List(Of String)
        ' Single quotes in the name are doubled to match SQL literal quoting; when no rows are
        ' found the list is returned empty.
        Dim sql As String = "SELECT VALUE FROM @schema.LOOKUP_VALUES WHERE NAME='" + Replace(name, "'", "''") + "' order by VALUE"
        Dim dt = ds.RunQuery(Data.PrepareSql(sql))
        Dim lst As New List(Of String)
        If dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                lst.Add(CStr(row("VALUE")))
            Next
        End If
        Return lst
    End Function

    Public Shared Function SelectLookupValuesDataView(ds As ISHDataSource, name As String, View_Name As String) As DataView
        Dim sql As String = "SELECT * FROM @schema." + View_Name + " WHERE NAME='" + Replace(name, "'", "''") + "' order by VALUE"
        Dim dt = ds.RunQuery(Data.PrepareSql(sql))
        Return dt.DefaultView
    End Function

    Public Shared Function SelectLookupValuesMultiSelectTable(ds As ISHDataSource, name As String, View_Name As String) As DataTable
        ' Adds a leading Checked bit column fixed at 0, one per row, ahead of the view's own
        ' columns.
        Dim sql As String = "SELECT Convert(bit,'0') as Checked,* FROM @schema." + View_Name + " WHERE NAME='" + Replace(name, "'", "''") + "' order by VALUE"
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function

    Public Shared Sub DeleteLookupValue(ds As ISHDataSource, id As Integer)
        Dim sql As String = "DELETE FROM @schema.LOOKUP_VALUES WHERE LOOKUPID=" + CStr(id)
        ds.ExcecuteNonQuery(Data.PrepareSql(sql))
    End Sub

    Public Shared Sub InsertLookupValue(ds As ISHDataSource, name As String, value As String)
        ' LOOKUP_BERID is stored as 0, and the id is the current maximum plus one from
        ' GetNextLookupID.
        Dim sql As String = "INSERT INTO @schema.LOOKUP_VALUES (LOOKUPID,LOOKUP_BERID,NAME,VALUE) VALUES(@id,0,@name,@val)"
        Dim lst As New List(Of DbParameter)
        lst.Add(ds.GetNewParameter("@id", GetNextLookupID(ds)))
        lst.Add(ds.GetNewParameter("@name", name))
        lst.Add(ds.GetNewParameter("@val", value))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), lst.ToArray)
    End Sub

    Private Shared Function GetNextLookupID(ds As ISHDataSource) As Integer
        ' On an empty table isnull turns the missing maximum into 0, so the first id is 1.
        Dim sql As String = "SELECT isnull(max(LOOKUPID),0) + 1 FROM @schema.LOOKUP_VALUES"
        Return CInt(ds.GetValue(Data.PrepareSql(sql)))
    End Function

    Public Shared Function GetDisplayName(ds As ISHDataSource, name As String) As String
        ' Reads the display name from one row with that name (TOP 1, with no ordering).
        Dim sql As String = "SELECT TOP 1 DISPLAY_NAME FROM @schema.LOOKUP_VALUES WHERE NAME='" + Replace(name, "'", "''") + "'"
        Return CStr(ds.GetValue(Data.PrepareSql(sql)))
    End Function
End Class
