' Loads, edits and saves the IP entries that fall inside the address range of a selected element.
' A View or Edit command event loads the element's full row, QueryIPs fetches the IPs between
' IPVON and IPBIS into m_IPTable, and IPs wraps that table in a sorted view for binding. Add and
' delete change only the in-memory table, and IsDirty compares row states to enable saving. Save
' writes added and changed rows, removes deleted ones by their original IP, then accepts the
' changes so the table counts as clean again.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports ISH
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports System.Diagnostics.CodeAnalysis

Public Class IPVerwaltungViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' WithEvents means that when QueryIPs assigns a new table, the RowChanged handler below is
    ''' attached to that table.
    ''' </summary>
    Private WithEvents m_IPTable As DataTable
    Private m_IPs As DataView
    Public Property IPs As DataView
        Get
            Return m_IPs
        End Get
        Set(value As DataView)
            m_IPs = value
            OnPropertyChanged("IPs")
        End Set
    End Property
    Private m_FullElement As DataRow
    ''' <summary>
    ''' Reads the "IPVON" column first and then "vonip". Returns an empty string when no element is
    ''' loaded or neither column exists.
    ''' </summary>
    Public ReadOnly Property IPVON As String
        Get
            If Not m_FullElement Is Nothing AndAlso m_FullElement.Table.Columns.Contains("IPVON") Then
                Return m_FullElement.Item("IPVON").ToString
            ElseIf Not m_FullElement Is Nothing AndAlso m_FullElement.Table.Columns.Contains("vonip") Then
                Return m_FullElement.Item("vonip").ToString
            End If
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property IPBIS As String
        Get
            If Not m_FullElement Is Nothing AndAlso m_FullElement.Table.Columns.Contains("IPBIS") Then
                Return m_FullElement.Item("IPBIS").ToString
            ElseIf Not m_FullElement Is Nothing AndAlso m_FullElement.Table.Columns.Contains("bisip") Then
                Return m_FullElement.Item("bisip").ToString
            End If
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Die führenden Oktette, die in IPBIS und IPVON gleich sind
    ''' </summary>
    Public ReadOnly Property Range As String
        Get
            Dim vonSplit As String() = IPVON.Split(".".ToCharArray)
            Dim bisSplit As String() = IPBIS.Split(".".ToCharArray)

            Dim ret As String = ""
            For i = 0 To 3
                If vonSplit(i) = bisSplit(i) Then
                    ret &= vonSplit(i) & "."
                Else
                    Exit For
                End If
            Next
            Return ret
        End Get
    End Property

    Public ReadOnly Property IsDirty As Boolean
        Get
            If Not IPs Is Nothing Then
                ' The Deleted state is included so that rows removed but not yet saved still count
                ' as pending changes.
                Dim dv As New DataView(IPs.Table, "", "", DataViewRowState.Added Or DataViewRowState.Deleted Or DataViewRowState.ModifiedCurrent)
                Return dv.Count > 0
            End If
            Return False
        End Get
    End Property

    <SuppressMessage("Microsoft.Globalization", "CA1303:Zeichenfolgenliterale als lokalisierte Parameter übergeben", MessageId:="TORRANOR.Framework.Core.MessageBoxes.show(System.String)")>
    Public Sub New(ByVal container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
    End Sub

    ''' <summary>
    ''' Called after loading, after deleting and on every row change so that bound buttons re-query
    ''' CanExecute. Save depends on this, because its state follows IsDirty.
    ''' </summary>
    Public Sub RaiseCanExecuteChanged()
        If Not Me.CommandAddNewIP Is Nothing Then
            Me.CommandAddNewIP.RaiseCanExecuteChanged()
        End If
        If Not Me.CommandDeleteIP Is Nothing Then
            Me.CommandDeleteIP.RaiseCanExecuteChanged()
        End If
        If Not Me.CommandSave Is Nothing Then
            Me.CommandSave.RaiseCanExecuteChanged()
        End If
    End Sub


#Region "Command AddNewIP"
    Private m_CommandAddNewIP As New DelegateCommand(Of Object)(AddressOf OnAddNewIP, AddressOf OnCanAddNewIP)
    Public ReadOnly Property CommandAddNewIP As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandAddNewIP
        End Get
    End Property

    Private Sub OnAddNewIP(param As Object)
        Try
            ' The new row's IP is prefilled with the shared prefix from Range for the user to
            ' complete. Adding it raises RowChanged, which refreshes the commands.
            Dim dr As DataRow = IPs.Table.NewRow
            dr.Item("IP") = Range
            IPs.Table.Rows.Add(dr)
        Catch ex As Exception
            LogHandler.LogError(GetType(IPVerwaltungViewModel), ex.Message, ex)
        End Try
    End Sub

    Private Function OnCanAddNewIP(param As Object) As Boolean
        Return True
    End Function
#End Region

#Region "Command DeleteIP"
    Private m_CommandDeleteIP As New DelegateCommand(Of Object)(AddressOf OnDeleteIP, AddressOf OnCanDeleteIP)
    Public ReadOnly Property CommandDeleteIP As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandDeleteIP
        End Get
    End Property

    Private Sub OnDeleteIP(param As Object)
        Try

            If MsgBox("Möchten sie die ausgewählte IP wirklich löschen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "IP löschen...") = vbYes Then
                ' A DataTable raises RowDeleted rather than RowChanged here, so the commands are
                ' refreshed explicitly on the next line.
                CType(param, DataRowView).Row.Delete()
                RaiseCanExecuteChanged()
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(IPVerwaltungViewModel), ex.Message, ex)
        End Try

    End Sub

    Private Function OnCanDeleteIP(param As Object) As Boolean
        Return True
    End Function
#End Region


#Region "Command Save"
    Private m_CommandSave As New DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanSave)
    Public ReadOnly Property CommandSave As DelegateCommand(Of Object)
        Get
            Return Me.m_CommandSave
        End Get
    End Property

    Private Sub OnSave(param As Object)
        ' Added and modified rows are saved one by one before any deletions are applied.
        Dim dv As New DataView(IPs.Table, "", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
        For Each drv As DataRowView In dv
            DBLayerITDoc.SaveIP(m_ds, drv.Row)
        Next

        dv = New DataView(IPs.Table, "", "", DataViewRowState.Deleted)
        For Each drv As DataRowView In dv
            ' The current version of a deleted row cannot be read, so the key is taken from the
            ' Original version.
            DBLayerITDoc.DeleteIP(m_ds, drv.Row.Item("IP", DataRowVersion.Original))
        Next
        ' AcceptChanges turns every row back to Unchanged and drops deleted rows, so IsDirty
        ' becomes false and Save is disabled.
        IPs.Table.AcceptChanges()
        CommandSave.RaiseCanExecuteChanged()

    End Sub

    Private Function OnCanSave(param As Object) As Boolean
        Return IsDirty
    End Function
#End Region

    Protected Overrides Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        Try
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    m_SelectedElement = CType(e.Param, SingleEntryCommandParameter).PIDXEntry
                    ' The full row supplies the IPVON and IPBIS range that QueryIPs uses next.
                    m_FullElement = DataElements.SelectFullElement(m_ds, m_AppSpace, m_SelectedElement)

                    QueryIPs()
                Case "TORRANOR_Save"
            End Select

        Catch ex As Exception
            LogHandler.ShowError(GetType(IPVerwaltungViewModel), "Fehler beim Laden des Elements." & ex.Message, ex)
        End Try

    End Sub

    Private Sub QueryIPs()
        Try
            If Not Me.m_SelectedElement Is Nothing Then

                m_IPTable = DBLayerITDoc.SelectIPs(m_ds, IPVON, IPBIS)
                ' Sorting on SortableIP orders the addresses, and CurrentRows hides rows already
                ' marked as deleted.
                IPs = New DataView(Me.m_IPTable, "", "SortableIP", DataViewRowState.CurrentRows)
                Me.RaiseCanExecuteChanged()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(IPVerwaltungViewModel), "Fehler beim Abfragen der IPs." & ex.Message, ex)
        End Try
    End Sub

    Private Sub m_IPTable_RowChanged(sender As Object, e As DataRowChangeEventArgs) Handles m_IPTable.RowChanged
        RaiseCanExecuteChanged()
    End Sub
End Class
