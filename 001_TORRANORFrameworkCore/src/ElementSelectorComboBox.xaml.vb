' A WPF control that fills a combo box with the result of the stored procedure named by
' StoredProcedureName, run on the active project's default data source, and exposes the chosen
' value as ElementHID. Each Loaded event runs LoadDaten, which queries, sets the items and selects
' the current ElementHID while m_RejectChanges blocks the write-back. After that, user selections
' write to ElementHID; the combo reads ElementHID only inside LoadDaten, so later outside changes
' of ElementHID do not move the selection.
Imports System.Windows
Imports System.Windows.Controls
Imports ISH
Imports ISH.XMLStructure

''' <summary>
''' Benutzt man als Input Control innerhalb von Faltblaettern
''' </summary>
Public Class ElementSelectorComboBox

#Region "Member"
    ''' <summary>
    ''' Result table of the last query; its DefaultView is the combo's ItemsSource.
    ''' </summary>
    Private m_Data As DataTable
    ''' <summary>
    ''' Copy of ElementHID taken before the query, so the selection can be restored on the freshly
    ''' set items.
    ''' </summary>
    Private m_ElementHID As Object

    ''' <summary>
    ''' True only during LoadDaten, so selection changes caused by replacing ItemsSource or
    ''' restoring the selection are not written to ElementHID; reset in Finally even on error.
    ''' </summary>
    Private m_RejectChanges As Boolean = False

#End Region

#Region "Dependency properties"
    Public Shared ValuePathProperty As DependencyProperty = _
                                       DependencyProperty.Register("ValuePath", _
                                                                   GetType(Object), _
                                                                   GetType(ElementSelectorComboBox)
                                                                   )
    Public Property ValuePath As Object
        Get
            Return (GetValue(ValuePathProperty))
        End Get
        Set(ByVal value As Object)
            SetValue(ValuePathProperty, value)
        End Set
    End Property

    Public Shared DisplayPathProperty As DependencyProperty = _
                                       DependencyProperty.Register("DisplayPath", _
                                                                   GetType(Object), _
                                                                   GetType(ElementSelectorComboBox)
                                                                   )
    Public Property DisplayPath As Object
        Get
            Return (GetValue(DisplayPathProperty))
        End Get
        Set(ByVal value As Object)
            SetValue(DisplayPathProperty, value)
        End Set
    End Property

    Public Shared StoredProcedureNameProperty As DependencyProperty = _
                                       DependencyProperty.Register("StoredProcedureName", _
                                                                   GetType(Object), _
                                                                   GetType(ElementSelectorComboBox)
                                                                   )
    Public Property StoredProcedureName As Object
        Get
            Return (GetValue(StoredProcedureNameProperty))
        End Get
        Set(ByVal value As Object)
            SetValue(StoredProcedureNameProperty, value)
        End Set
    End Property


    Public Shared ElementUidProperty As DependencyProperty = _
                                   DependencyProperty.Register("ElementUid", _
                                                               GetType(Object), _
                                                               GetType(ElementSelectorComboBox), _
                                                               New PropertyMetadata(DBNull.Value))
    Public Property ElementUid As Object
        Get
            Return (GetValue(ElementUidProperty))
        End Get
        Set(ByVal value As Object)
            SetValue(ElementUidProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to DBNull.Value; the registered change callback has an empty body.
    ''' </summary>
    Public Shared ElementHIDProperty As DependencyProperty = _
                                   DependencyProperty.Register("ElementHID", _
                                                               GetType(Object), _
                                                               GetType(ElementSelectorComboBox), _
                                                               New PropertyMetadata(DBNull.Value, AddressOf OnElementHIDChanged))


    Public Property ElementHID As Object
        Get
            Return GetValue(ElementHIDProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ElementHIDProperty, value)
        End Set
    End Property

    Private Shared Sub OnElementHIDChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub


    Public Shared DefaultAppspaceUIDProperty As DependencyProperty = _
                                       DependencyProperty.Register("DefaultAppspaceUID", _
                                                                   GetType(Object), _
                                                                   GetType(ElementSelectorComboBox))
    Public Property DefaultAppspaceUID As Object
        Get
            Return (GetValue(DefaultAppspaceUIDProperty))
        End Get
        Set(ByVal value As Object)
            SetValue(DefaultAppspaceUIDProperty, value)
        End Set
    End Property

#End Region

    Public Sub New()

        InitializeComponent()
    End Sub

#Region "Events"

    ''' <summary>
    ''' Runs on every Loaded event, so re-adding the control to the tree re-runs the query.
    ''' </summary>
    Private Sub ElementSelectorComboBox_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            LoadDaten()
        Catch ex As Exception
            LogHandler.LogError(GetType(CompanySelector), "CompanySelector_Loaded", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Loads only when a data source exists and StoredProcedureName is neither Nothing nor the
    ''' empty string; otherwise the existing items and selection are left unchanged.
    ''' </summary>
    Private Sub LoadDaten()

        Try
            m_RejectChanges = True
            m_ElementHID = ElementHID

            Dim ds As ISHDataSource = XMLProject.ActiveProject.DefaultDataSource

            ' String.Empty.Equals compares against the object, so a non-string name passes this
            ' check and is then converted by CStr.
            If Not ds Is Nothing AndAlso Not StoredProcedureName Is Nothing AndAlso Not String.Empty.Equals(StoredProcedureName) Then
                m_Data = ds.ExcecuteProcedureQuery(CStr(StoredProcedureName))

                Me.cmbElement.ItemsSource = m_Data.DefaultView
                Me.cmbElement.SelectedValue = m_ElementHID
            End If
        Catch ex As Exception
            ' Errors are handled here with ShowError, so the LogError catch in the Loaded handler
            ' is reached only if LoadDaten itself throws outside its own catch.
            LogHandler.ShowError(GetType(CompanySelector), "Fehler beim auswählen der Firma.", ex)
        Finally
            m_RejectChanges = False
        End Try
    End Sub


    ''' <summary>
    ''' With no matching item selected, leftover text is cleared when focus leaves, so the box shows
    ''' no value that ElementHID does not hold.
    ''' </summary>
    Private Sub cmbElement_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbElement.LostFocus
        If cmbElement.SelectedValue Is Nothing Then
            Me.cmbElement.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Updates the field and the dependency property together, so bindings on ElementHID see the
    ''' user's choice; Nothing is written when the selection is cleared.
    ''' </summary>
    Private Sub cmbElement_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbElement.SelectionChanged
        If m_RejectChanges Then Return

        m_ElementHID = cmbElement.SelectedValue
        ElementHID = m_ElementHID
    End Sub
#End Region


End Class
