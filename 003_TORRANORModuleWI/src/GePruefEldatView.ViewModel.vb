' Binds one element-data row of a test record to the view and tracks whether the user has edited
' it. A region context change loads the record's row and attaches a RowChanged handler to its
' table, creating an empty row keyed to the record when none exists. The handler publishes a
' dirty-state event, while m_RejectEvent silences it during writes made by the code itself, such
' as null-to-False correction, saving and cancel restoration. Save writes the row through the
' database layer only when its key matches the command's GUID, and Cancel rolls the row back.
Option Explicit On
Option Infer On

Imports System.Windows
Imports TORRANOR.Framework.Core.Events
Imports ISH
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports ISH.XMLStructure.Expressions

Public Class GePruefElDataViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase
    Private m_ElDataRow As DataRowView
    ''' <summary>
    ''' While True, OnRowDataChanged publishes nothing, so writes made by the code are not reported
    ''' to listeners as user edits.
    ''' </summary>
    Private m_RejectEvent As Boolean = False
    Private m_IsMgdElementMatrixOption As Boolean

    Public Property ElDataRow As DataRowView
        Get
            Return m_ElDataRow
        End Get
        Private Set(value As DataRowView)
            m_ElDataRow = value
            If Not value Is Nothing Then
                ' Restoring the previous value instead of resetting to False keeps suppression on
                ' when the setter runs inside a block that already set it, as the Cancel path
                ' does.
                Dim oldRejectEvent = m_RejectEvent
                m_RejectEvent = True
                CorrectBoolDBNullValues(m_ElDataRow.Row)
                m_RejectEvent = oldRejectEvent
            End If
        End Set

    End Property
#Region " Combo lists for elements "
    Public ReadOnly Property Schutzklassen As String()
        Get
            Return TORRANOR.Framework.Core.ModuleLayers.WI.Schutzklassen.ToArrayFirstEmpty()
        End Get
    End Property
    Public ReadOnly Property SchutzklassenAnwendungsteil As String()
        Get
            Return TORRANOR.Framework.Core.ModuleLayers.WI.SchutzklassenAnwendungsteil.ToArrayFirstEmpty()
        End Get
    End Property

    Public ReadOnly Property MgdMainGroup As Dictionary(Of String, String)
        Get
            ' A new dictionary is built on every read; the empty key with empty text lets the
            ' combo show no main group.
            Return New Dictionary(Of String, String) From {
            {"", ""},
            {"MGD_THERAPY", "Therapiegeräte"},
            {"MGD_DIAGNOSE", "Diagnosegeräte"},
            {"MGD_FACILITY", "Medizinische Einrichtung"},
            {"MGD_LABORATORY", "Laborgeräte"},
            {"MGD_EMERGENCY", "Notfallgeräte"}
            }
        End Get
    End Property

    Public ReadOnly Property IsMgdElementMatrixOption As Boolean
        Get
            Return m_IsMgdElementMatrixOption
        End Get
    End Property

    Public ReadOnly Property IsVisibleMgdElementMatrixOption As Visibility
        Get
            ' The visibility is inverted: controls bound here are collapsed when the matrix option
            ' is set and visible otherwise.
            If m_IsMgdElementMatrixOption Then
                Return Visibility.Collapsed
            End If
            Return Visibility.Visible
        End Get
    End Property

#End Region
    ''' <summary>
    ''' C'tor
    ''' </summary>
    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As TORRANOR.Framework.Core.ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        ' Rows are loaded only in response to region context changes, so ElDataRow stays Nothing
        ' until the first change.
        AddHandler OnRegionContextValueChanged, AddressOf OnRegionContextValueChangedHandler
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                Return
            Case "TORRANOR_Save"
                Dim param As TORRANOR.Framework.Core.SingleEntryCommandParameter = CType(e.Param, TORRANOR.Framework.Core.SingleEntryCommandParameter)
                If Not Me.ElDataRow Is Nothing Then
                    ' Keys are compared as lower-cased strings, so GUID text that differs only in
                    ' letter case still matches; on a mismatch nothing is saved and a warning is
                    ' logged.
                    If Me.ElDataRow("PIDX_UID").ToString.ToLower = param.GUID.ToLower Then
                        TORRANOR.Framework.Core.ModuleLayers.WI.DBlayerGEPruef.InsertUpdateGePruefElData(Me.m_ds, Me.ElDataRow.Row(), New Guid(param.GUID), True, True)
                        ' Suppression is switched on after the insert/update, so the key write and
                        ' AcceptChanges below do not mark the view dirty again.
                        m_RejectEvent = True
                        If IsDBNull(Me.ElDataRow("PIDX_UID")) Then
                            Me.ElDataRow("PIDX_UID") = New Guid(param.GUID)
                        End If
                        ' AcceptChanges makes the stored values the row's original version, so a
                        ' later Cancel's RejectChanges returns to what was saved.
                        Me.ElDataRow.Row.AcceptChanges()
                        m_RejectEvent = False
                    Else
                        Dim msg As String = String.Format("Trying to save wrong geeprufrow row_pidx_uid: {0}, param_pidx_uid: {1}", Me.ElDataRow("PIDX_UID").ToString.ToLower, param.GUID.ToLower)
                        LogHandler.LogWarn(GetType(GePruefElDataViewModel), msg)
                    End If
                Else
                    Dim msg As String = String.Format("Trying to save empty geeprufrow param_pidx_uid: {0}", param.GUID.ToLower)
                    LogHandler.LogError(GetType(GePruefElDataViewModel), msg)
                End If
            Case "TORRANOR_Cancel"
                If Not Me.ElDataRow Is Nothing Then
                    ' For a row that was added and never saved, RejectChanges removes it from its
                    ' table, so a new row with the same key is added and bound in its place.
                    Dim row As DataRow = Me.ElDataRow.Row
                    ' The key is read before RejectChanges because a row that becomes detached no
                    ' longer exposes its values.
                    Dim uid = row("PIDX_UID")
                    row.RejectChanges()
                    If row.RowState = DataRowState.Detached Then
                        m_RejectEvent = True
                        Dim newRow = row.Table.NewRow()
                        newRow("PIDX_UID") = uid
                        row.Table.Rows.Add(newRow)
                        Me.ElDataRow = row.Table.DefaultView(0)
                        m_RejectEvent = False
                    End If
                    ' This is raised even when the same row stays bound, so bindings re-read the
                    ' restored values.
                    OnPropertyChanged("ElDataRow")
                End If
        End Select

    End Sub

#Region " EVENT HANDLER SECTION "

    Private Sub OnRegionContextValueChangedHandler(sender As Object, e As EventArgs)
        ' Only a DataRowViewWrapper context binds a row; any other context, including Nothing,
        ' unhooks and clears it.
        Dim o = Framework.Core.AttachedProperties.GetRegionContext(Me.View)

        If TypeOf o Is TORRANOR.Framework.Core.DataRowViewWrapper Then
            Dim wrapper As TORRANOR.Framework.Core.DataRowViewWrapper = DirectCast(o, TORRANOR.Framework.Core.DataRowViewWrapper)
            ' If the record has no element data yet, one new row keyed to its UID is added, so the
            ' form always has a row to edit; that row stays Added until a save accepts it.
            Dim dt As DataTable = Framework.Core.ModuleLayers.WI.DBlayerGEPruef.SelectGeElData(m_ds, wrapper.Item("UID"))
            m_IsMgdElementMatrixOption = wrapper.IsMgdElementMatrixOption
            OnPropertyChanged("IsVisibleMgdElementMatrixOption")
            OnPropertyChanged("IsMgdElementMatrixOption")
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                Dim newRow = dt.NewRow()
                newRow("PIDX_UID") = wrapper("UID")
                dt.Rows.Add(newRow)
            End If

            'unhook if needed
            If Not Me.ElDataRow Is Nothing Then
                ' The handler is removed from the old table before rebinding, so switching records
                ' does not stack handlers or let a previous table mark this view dirty.
                RemoveHandler Me.ElDataRow.Row.Table.RowChanged, AddressOf OnRowDataChanged
            End If
            ' If dt is Nothing, the comparison yields Nothing, which If treats as False, so no new
            ' row is bound.
            If dt?.Rows?.Count > 0 Then
                ' The setter corrects Boolean nulls before the handler is attached, so those
                ' writes raise no dirty event.
                Me.ElDataRow = dt.DefaultView(0)
                AddHandler Me.ElDataRow.Row.Table.RowChanged, AddressOf OnRowDataChanged
            End If
            OnPropertyChanged("ElDataRow")
        Else
            If Not Me.ElDataRow Is Nothing Then
                RemoveHandler Me.ElDataRow.Row.Table.RowChanged, AddressOf OnRowDataChanged
            End If
            Me.ElDataRow = Nothing
            OnPropertyChanged("ElDataRow")
        End If
    End Sub

    ''' <summary>
    ''' Every DBNull in a Boolean column is replaced with False, so Boolean bindings get a value;
    ''' this makes an unchanged row Modified.
    ''' </summary>
    Private Sub CorrectBoolDBNullValues(row As DataRow)
        For Each c As DataColumn In row.Table.Columns
            If c.DataType Is GetType(Boolean) AndAlso IsDBNull(row.Item(c.ColumnName)) Then
                row(c.ColumnName) = False
            End If
        Next
    End Sub

    Private Sub OnRowDataChanged(sender As Object, e As DataRowChangeEventArgs)
        ' A change to any row of the bound table publishes True; this handler never publishes
        ' False.
        If Not m_RejectEvent Then
            'propagate edit event
            m_Eventaggregator.GetEvent(Of EditingDirtyStateChanged).Publish(New EditingDirtyStateChangedEventArgs(Me, True))
        End If
    End Sub

#End Region
End Class
