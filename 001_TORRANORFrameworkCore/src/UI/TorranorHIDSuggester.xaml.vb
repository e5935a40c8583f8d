' Hosts a single ucStandortSelector in LayoutRoot and ties it to an element's location assignment.
' When loaded, it hides actions whose commands the user lacks. It then either binds the selector
' through BindingPath or, for a DataRowViewWrapper context, looks up the element's current
' assignment of type AssignType and preselects it. When the inner selector reports a change, the
' new assignment is written through DataElements.UpdateElementAssign, and StandortChanged is
' raised only if that write succeeds. The data source and application space come from the
' four-argument constructor.
Imports ISH.XMLStructure
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.ComponentModel
Imports ISH.BLL

Namespace UI
Partial Public Class TORRANORStandortSelector
    Inherits UserControl

#Region "AttachedProperties"

    ''' <summary>
    ''' Attached property with a Guid.Empty default, read and written on any DependencyObject
    ''' through GetAssignType and SetAssignType. The control's own logic reads the AssignType
    ''' auto-property instead.
    ''' </summary>
    Public Shared ReadOnly AssignTypeProperty As DependencyProperty =
                           DependencyProperty.RegisterAttached(
                           "AssignType",
                            GetType(Guid),
                            GetType(TORRANORStandortSelector),
                            New PropertyMetadata(Guid.Empty))


    Public Shared ReadOnly BindingPathProperty As DependencyProperty =
                           DependencyProperty.RegisterAttached(
                           "BindingPath",
                            GetType(String),
                            GetType(TORRANORStandortSelector),
                            New PropertyMetadata(""))

#End Region

    Public Property AssignType As Guid

    Public Property BindingPath As String

    ''' <summary>
    ''' Throws ArgumentNullException for a null element, as do the other three accessors.
    ''' </summary>
    Public Shared Function GetAssignType(element As DependencyObject) As Guid
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return CType(element.GetValue(TORRANORStandortSelector.AssignTypeProperty), Guid)
    End Function

    Public Shared Sub SetAssignType(element As DependencyObject, value As Guid)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(TORRANORStandortSelector.AssignTypeProperty, value)
    End Sub

    Public Shared Function GetBindingPath(element As DependencyObject) As String
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return CType(element.GetValue(TORRANORStandortSelector.BindingPathProperty), String)
    End Function

    Public Shared Sub SetBindingPath(element As DependencyObject, value As String)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(TORRANORStandortSelector.BindingPathProperty, value)
    End Sub

    ''' <summary>
    ''' One selector instance is created per control and re-added to LayoutRoot on each load.
    ''' </summary>
    Protected WithEvents m_Selector As New ucStandortSelector

    Public ReadOnly Property InternalStandortSelector As ucStandortSelector
        Get
            Return Me.m_Selector
        End Get
    End Property

#Region "Events"
    Public Event StandortChanged()
#End Region

#Region "Konstrutoren"
    Public Sub New()
        Me.InitializeComponent()

    End Sub

    Protected m_OldRKVID As String
    Protected m_ds As ISHDataSource
    Protected m_AppSpace As ApplicationSpace

    Public Sub New(Container As Unity.IUnityContainer, eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ds As ISH.XMLStructure.ISHDataSource, appSpace As ApplicationSpace)
        Me.InitializeComponent()
        m_AppSpace = appSpace
        m_ds = ds
    End Sub
#End Region

    ''' <summary>
    ''' Without TORRANOR_Assign the plan and open-dialog actions are hidden. Without TORRANOR_DeleteAssign the
    ''' delete action is hidden.
    ''' </summary>
    Private Sub TORRANORStandortSelector_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'Security-Handling
        If m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_Assign") = False Then
            m_Selector.ShowFromPlan = Visibility.Collapsed
            m_Selector.ShowOpenDialog = Visibility.Collapsed

        End If

        If m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_DeleteAssign") = False Then
            m_Selector.ShowDelete = Visibility.Collapsed
        End If

        ' Nothing also compares equal to String.Empty, so an unset path takes the lookup branch.
        If Me.BindingPath <> String.Empty Then
            m_Selector.Binding = New Binding(BindingPath)
        Else
            Dim dt As DataTable = Nothing

            If TypeOf Me.DataContext Is DataRowViewWrapper Then
                Dim drv As DataRowViewWrapper = DirectCast(Me.DataContext, DataRowViewWrapper)

                'Im Attributtab wird beim ändern des HIDs nun der Standort nicht mehr zurückgesetzt.
                'Ursache: Standort kann nicht in Beziehung zum bisherigem HID gefunden werde
                Try
                    ' The original HID, when its column exists and holds a non-empty value, is
                    ' preferred, so a location still resolves while the row's HID is being edited.
                    ' Otherwise the current HID is used. Any exception in the lookup is swallowed
                    ' and leaves dt as Nothing.
                    If drv.Row.Row.Table.Columns.Contains("ORIG_HID") = True AndAlso drv.Item("ORIG_HID").ToString() <> String.Empty Then
                        dt = DataElements.SelectAssignedElements(m_ds, m_AppSpace, AssignType, New String() {CType(drv.Item("ORIG_HID"), String)}, DataElements.Side.Right, True)
                    Else
                        dt = DataElements.SelectAssignedElements(m_ds, m_AppSpace, AssignType, New String() {CType(drv.Item("HID"), String)}, DataElements.Side.Right, True)
                    End If
                Catch

                End Try
            End If

            ' Only the first assigned row's Id2 is used as the current location. With no row, or
            ' after a failed lookup, the selector is cleared.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                'bei mehrere Instanzen des Standortselectors können diese direkt in der Tabelle angezeigt werden
                Me.m_OldRKVID = dt.Rows(0)("Id2").ToString()
                Me.m_Selector.RKVID = dt.Rows(0)("Id2").ToString()
            Else
                Me.m_Selector.RKVID = Nothing
            End If
        End If
        ' Clearing first stops a repeated Loaded from adding the same instance twice, which WPF
        ' rejects because an element can have only one parent.
        LayoutRoot.Children.Clear()
        LayoutRoot.Children.Add(m_Selector)
    End Sub

    Protected Overridable Sub m_Selector_StandortChanged(RKVID As String, oldRkvId As String) Handles m_Selector.StandortChanged
        Dim hid = GetHidFromDataContenxt()

        ' TYPE_UID is read late-bound from the DataContext. The event fires only when
        ' ChangedLocation reports a successful update.
        If ChangedLocation(hid, Me.DataContext("TYPE_UID"), RKVID, oldRkvId) = True Then
            RaiseStandortChangedEvent()
        End If
    End Sub

    Protected Function GetHidFromDataContenxt() As String
        Return Tools.GetRealHidFromRow(Me.DataContext)
    End Function

    Function ChangedLocation(hid As String, typeUid As Guid, rkvId As String, oldRkvId As String) As Boolean
        ' Without an assignment type nothing is written, and Return Nothing in a Boolean function
        ' yields False, so no change event follows.
        If Me.AssignType <> Guid.Empty Then
            Dim result = DataElements.UpdateElementAssign(m_ds, hid, typeUid, AssignType, rkvId, oldRkvId, m_AppSpace)

            ' A failed update shows the result message as info and returns False.
            If result.Positiv = False Then
                ISH.LogHandler.ShowInfo(GetType(TORRANORStandortSelector), result.Msg)
            End If

            Return result.Positiv
        End If
        Return Nothing
    End Function


    Protected Sub RaiseStandortChangedEvent()
        RaiseEvent StandortChanged()
    End Sub

End Class
End Namespace
