' A control that shows and edits the TÜV ID of one element. The element is found either by a Guid
' in PidxUid, which is the matrix case, or by Hid. Load runs on Loaded and again whenever PidxUid
' changes. It takes the data source, user and application space from the region manager, finds the
' element, and then sets the state of both buttons. Changing the ID opens MGDSelectTuevNumbers for
' the owning MGD device node and marks the chosen number as used. The new value is stored either
' as a matrix entry or through the TORRANOR_Save command.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports System.Windows.Media
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.ModuleLayers
Imports Microsoft.Practices.Unity

Partial Public Class ucMGDSelectTuevNumber
    ''' <summary>
    ''' These fields are filled only by Load, and only when a region manager is found. Until then
    ''' they stay Nothing.
    ''' </summary>
    Private m_ds As ISH.XMLStructure.ISHDataSource
    Private m_UserId As Integer
    Private m_AppSpace As TORRANOR.Framework.Core.ApplicationSpace
    Private m_SelectedElement As PIDXEntry
    Private m_RegionManager As TORRANORRegionManager

    Public Shared ReadOnly HidProperty As DependencyProperty = DependencyProperty.Register("Hid", GetType(String), GetType(ucMGDSelectTuevNumber), New PropertyMetadata(""))

    ''' <summary>
    ''' The callback reloads the whole control, so rebinding PidxUid switches it to another element.
    ''' </summary>
    Public Shared ReadOnly PidxUidProperty As DependencyProperty = DependencyProperty.Register("PidxUid", GetType(Object), GetType(ucMGDSelectTuevNumber), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnPidxUidPropertyChanged)))

    Public Shared ReadOnly TuevIdProperty As DependencyProperty = DependencyProperty.Register("TuevId", GetType(String), GetType(ucMGDSelectTuevNumber), New PropertyMetadata(""))

    Public Shared ReadOnly IsMgdElementMatrixOptionProperty As DependencyProperty = DependencyProperty.Register("IsMgdElementMatrixOption", GetType(Boolean), GetType(ucMGDSelectTuevNumber), New PropertyMetadata(False))

    Public Property Hid As String
        Get
            Return CStr(GetValue(HidProperty))
        End Get
        Set(value As String)
            SetValue(HidProperty, value)
        End Set
    End Property

    Public Property PidxUid As Object
        Get
            Return GetValue(PidxUidProperty)
        End Get
        Set(value As Object)
            SetValue(PidxUidProperty, value)
        End Set
    End Property

    Private Shared Sub OnPidxUidPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, ucMGDSelectTuevNumber).OnPidxUidChanged(e)
    End Sub

    Private Sub OnPidxUidChanged(e As DependencyPropertyChangedEventArgs)
        Load()
    End Sub

    Public Property TuevId As String
        Get
            Return CStr(GetValue(TuevIdProperty))
        End Get
        Set(value As String)
            ' SetCurrentValue keeps any binding on TuevId in place when the control assigns the
            ' value itself.
            SetCurrentValue(TuevIdProperty, value)
        End Set
    End Property

    Public Property IsMgdElementMatrixOption As Boolean
        Get
            Return CBool(GetValue(IsMgdElementMatrixOptionProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsMgdElementMatrixOptionProperty, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Works out the HID of the MGD device node that owns the reserved numbers, lets the user pick
    ''' one, confirms it, and then stores it.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim hidMGDGeraet = ""
        If IsMgdElementMatrixOption Then
            Dim hidRKV As String = DataElements.SelectRKVIDByHID(m_ds, m_SelectedElement.HID.ToString, True, "")
            If hidRKV <> String.Empty Then
                hidMGDGeraet = ModuleLayers.WI.DBLayerMGD.SelectMgdListPidxElement(m_ds, hidRKV)

                ' Retries with the first 6 characters of the RKV id. For example, a 9-character
                ' RKV id with no list node is searched again at its 6-character level.
                If hidMGDGeraet = String.Empty AndAlso hidRKV.Length > 6 Then
                    'Falls eine Kaskade angelegt ist bei dem kein MGD GERAET Knoten auf der RKV Ebene liegt 
                    'auf allen anderen Kaskaden aber schon, 
                    'dann muss die Aufrufende Ebene gekürzt werden um noch eine Suche durchzuführen. 
                    hidMGDGeraet = ModuleLayers.WI.DBLayerMGD.SelectMgdListPidxElement(m_ds, hidRKV.Substring(0, 6))
                End If
            End If

            ' In the matrix case the dialog is never opened without an owning list node.
            If hidMGDGeraet = String.Empty Then
                MsgBox("Die TÜV ID kann nicht geändert werden, da keine MGD Hauptübersicht gefunden wurde.", MsgBoxStyle.Information, "TÜV ID ändern")
                Return
            End If
        Else
            ' Outside the matrix, the owning node is the parent of the selected element's HID.
            hidMGDGeraet = CStr(m_SelectedElement.HID.Parent)
        End If

        Dim selectTuevNumber As New MGDSelectTuevNumbers(m_ds, hidMGDGeraet)
        ' ShowDialog returns a nullable Boolean. It is True only after OK was pressed with a row
        ' selected.
        If selectTuevNumber.ShowDialog Then
            If MsgBox("Die TÜV ID " & selectTuevNumber.SelectedTuevNumber & " wird reserviert und kann nicht mehr verwendet werden!" & vbCrLf & "Möchten Sie diese TÜV ID verwenden?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TÜV ID") = MsgBoxResult.Yes Then
                TuevId = selectTuevNumber.SelectedTuevNumber
                ' The number is marked as used with the current user id before the element itself
                ' is updated.
                ModuleLayers.WI.DBLayerMGD.UpdateReservedTuevNumberUsed(m_ds, TuevId, m_UserId)
                If IsMgdElementMatrixOption Then
                    ModuleLayers.WI.DBLayerMGD.InsertUpdateMgdElementTuevId(m_ds, PidxUid, Hid, TuevId)
                Else
                    m_AppSpace.GetCommand("TORRANOR_Save").Execute(New SingleEntryCommandParameter(CStr(m_SelectedElement.HID), m_SelectedElement.GUID, m_SelectedElement))
                End If
            End If
        End If

        ' Runs after a change, a decline or a cancel alike, so the buttons always reflect the
        ' current TuevId.
        CanChangeTuevId()
        CanRemoveTuevId()
    End Sub

    Private Sub Button_ClickRemove(sender As Object, e As RoutedEventArgs)
        If MsgBox("Die Tüv ID " & TuevId & " wird entfernt!" & vbCrLf & "Sind Sie sicher das Sie die Tüv ID entfernen möchten?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Tüv-ID ändern") = MsgBoxResult.Yes Then
            ' Passes Nothing as the user, so the reservation is updated without a user id.
            ModuleLayers.WI.DBLayerMGD.UpdateReservedTuevNumberUsed(m_ds, TuevId, Nothing)
            ' The ID is cleared before it is persisted, so an empty value is written.
            TuevId = ""
            If IsMgdElementMatrixOption Then
                ModuleLayers.WI.DBLayerMGD.InsertUpdateMgdElementTuevId(m_ds, PidxUid, Hid, TuevId)
            Else
                m_AppSpace.GetCommand("TORRANOR_Save").Execute(New SingleEntryCommandParameter(CStr(m_SelectedElement.HID), m_SelectedElement.GUID, m_SelectedElement))
            End If
        End If

        CanChangeTuevId()
        CanRemoveTuevId()
    End Sub

    Private Sub ucMGDSelectTuevNumber_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Skipped in the designer, where no region manager or data source exists.
        If DesignerProperties.GetIsInDesignMode(Me) Then
            Return
        End If

        Load()
    End Sub

    Private Sub Load()
        ' If no region manager is found, everything below is skipped and the buttons keep their
        ' XAML state.
        m_RegionManager = CType(TORRANORRegionManager.FindRegionManager(Me), TORRANORRegionManager)
        'first - check for regionManager (may not be the case if this control initialized unde Design Mode)
        If m_RegionManager IsNot Nothing Then
            m_ds = m_RegionManager.AppSpace.UnityContainer.Resolve(Of ISH.XMLStructure.ISHDataSource)()
            m_UserId = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
            m_AppSpace = m_RegionManager.AppSpace
            'zweites Problem - Die Knotenposition unterhalb der Matrix, falls die Matrix aufgerufen wird.
            'Hierzu identifiziere den HID des übergeordneten Knoten.
            If PidxUid IsNot Nothing AndAlso TypeOf PidxUid Is Guid Then
                ' Matrix case: the element is looked up by its Guid, and Hid is overwritten with
                ' the element's HID.
                m_SelectedElement = DataElements.SelectElement(m_ds, PidxUid.ToString(), "")
                If m_SelectedElement IsNot Nothing Then
                    SetCurrentValue(HidProperty, m_SelectedElement.HID.ToString)
                End If
                Dim mgdItem As DataRow = ModuleLayers.WI.DBLayerMGD.SelectMGDItemByPidxUid(m_ds, PidxUid)
                If mgdItem IsNot Nothing Then
                    ' TuevId comes from the MGD item row. If there is no row it is reset to an
                    ' empty string.
                    TuevId = mgdItem.Item("tuv_id").ToString()
                Else
                    TuevId = ""
                End If
            Else
                ' Hid case: if no plain element exists, the HID is looked up as a PIDX_VIEW_MGD
                ' view entry and its OriginalHID is used instead.
                m_SelectedElement = DataElements.SelectElement(m_ds, New TORRANOR.Framework.Core.HID(Hid), "")
                If m_SelectedElement Is Nothing Then
                    Dim view As PIDXViewEntry = CType(DataElements.SelectElement(m_ds, New TORRANOR.Framework.Core.HID(Hid), "PIDX_VIEW_MGD"), PIDXViewEntry)
                    If view IsNot Nothing Then
                        m_SelectedElement = DataElements.SelectElement(m_ds, New TORRANOR.Framework.Core.HID(view.OriginalHID), "")
                    End If
                End If
            End If

            ' Both functions are called only for their effect on the buttons. Their return values
            ' are ignored here.
            CanChangeTuevId()
            CanRemoveTuevId()
        End If
    End Sub

    Private Function CanChangeTuevId() As Boolean
        Dim result = False
        ' Requires the edit permission for this Hid and a resolved element.
        If m_RegionManager.AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_EditTuevNumbers, Hid) AndAlso m_SelectedElement IsNot Nothing Then
            If m_SelectedElement.TypeId = FixedGUIDs.MGD_Geraet_TUV OrElse IsMgdElementMatrixOption Then
                ' With no current ID, a change is always allowed once the permission and type
                ' checks pass.
                If TuevId Is Nothing OrElse TuevId = "" OrElse TuevId Is String.Empty Then
                    result = True
                Else
                    ' Single quotes are doubled to embed the ID in the SQL literal. Any
                    ' OT_MGD_PRUEFKOPF row with this FKENN_ID blocks the change, and so does a
                    ' query that returns Nothing.
                    Dim query = "Select * from ISH_TORRANOR.OT_MGD_PRUEFKOPF where FKENN_ID = '" & TuevId.Replace("'", "''") & "'"
                    Dim table As DataTable = m_ds.RunQuery(query)
                    If table IsNot Nothing AndAlso table.Rows.Count = 0 Then
                        result = True
                    End If
                End If

            End If
        End If

        btnTuev.IsEnabled = result

        Return result
    End Function

    Private Function CanRemoveTuevId() As Boolean
        Dim result = False
        If m_RegionManager.AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_EditTuevNumbers, Hid) AndAlso m_SelectedElement IsNot Nothing Then
            If m_SelectedElement.TypeId = FixedGUIDs.MGD_Geraet_TUV OrElse IsMgdElementMatrixOption Then
                ' Removal needs an existing ID, and it is blocked by the same OT_MGD_PRUEFKOPF
                ' check as a change.
                If TuevId IsNot Nothing AndAlso TuevId <> "" AndAlso TuevId IsNot String.Empty Then

                    Dim query = "Select * from ISH_TORRANOR.OT_MGD_PRUEFKOPF where FKENN_ID = '" & TuevId.Replace("'", "''") & "'"
                    Dim table As DataTable = m_ds.RunQuery(query)

                    If table IsNot Nothing AndAlso table.Rows.Count = 0 Then
                        result = True
                    End If
                End If
            End If
        End If
        btnTuevRemove.IsEnabled = result

        If btnTuevRemove.IsEnabled Then
            btnTuevRemove.Visibility = Visibility.Visible
        Else
            ' Hidden, not Collapsed, so the button keeps its layout space when it disappears.
            btnTuevRemove.Visibility = Visibility.Hidden
        End If

        Return result
    End Function

End Class
