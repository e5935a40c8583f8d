' Backs a dialog for editing the whole list of qualifications, held in one DataTable loaded
' through DBLayerWI. The grid edits that table's DefaultView directly. Each RowChanged event makes
' save, reject, close and finish re-check whether they can run, and those checks look at the
' table's pending Added or Modified rows. Save writes those rows back, accepts them and reloads,
' while reject discards them and reloads. Close and finish both end by raising the base OK event,
' and finish saves first.
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity

Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Imports ISH.XMLStructure

Imports ISH.BLL

Public Class WIQualificationViewModel
    Inherits DialogViewModel

#Region " Constructor"
    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        LoadQualifications()
        InitCommands()
    End Sub
#End Region
#Region " Quals laden"
    Private m_Qualifications As DataView
    Public Property Qualifications As DataView
        Get
            Return m_Qualifications
        End Get
        Set(value As DataView)
            m_Qualifications = value
            OnPropertyChanged("Qualifications")
        End Set
    End Property

    Private Sub LoadQualifications()
        Qualifications = DBLayerWI.SelectAllQualifications(m_ds).DefaultView
        ' The handler is attached to the table the reload returns, so edits on a freshly loaded
        ' table keep updating the buttons' enabled state.
        AddHandler Qualifications.Table.RowChanged, AddressOf OnDefRowChanged
    End Sub
    ''' <summary>
    ''' Raising CanExecuteChanged makes bound buttons call their OnCan functions again, so editing
    ''' one cell turns save, reject and finish on. Delete is not refreshed here because its check
    ''' never changes.
    ''' </summary>
    Private Sub OnDefRowChanged(sender As Object, e As DataRowChangeEventArgs)
        Try
            m_CommandSaveQualifications.RaiseCanExecuteChanged()
            m_CommandRejectChanges.RaiseCanExecuteChanged()
            m_CommandClose.RaiseCanExecuteChanged()
            m_CommandAbschliessen.RaiseCanExecuteChanged()
        Catch ex As Exception
            MsgBox("Fehler beim Ändern eines Werts in der Zeile." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")

        End Try
    End Sub

#End Region

#Region " Selected Def"
    Private m_SelectedQualification As DataRowView
    Public Property SelectedQualification As DataRowView
        Get
            Return m_SelectedQualification
        End Get
        Set(value As DataRowView)
            m_SelectedQualification = value
            OnPropertyChanged("SelectedQualification")
        End Set
    End Property
#End Region
#Region " Commands "
    Private Sub InitCommands()
        m_CommandSaveQualifications = New DelegateCommand(Of String)(AddressOf OnSaveQualifications, AddressOf OnCanSaveQualifications)
        m_CommandRejectChanges = New DelegateCommand(Of String)(AddressOf OnRejectQualifiacations, AddressOf OnCanRejectQualificationsChanges)
        m_CommandDeleteQualification = New DelegateCommand(Of String)(AddressOf OnDeleteQualifications, AddressOf OnCanDeleteQualifications)
        m_CommandClose = New DelegateCommand(Of String)(AddressOf OnClose, AddressOf OnCanClose)
        m_CommandAbschliessen = New DelegateCommand(Of String)(AddressOf OnAbschliessen, AddressOf OnCanAbschliessen)
    End Sub

#Region " Abschliessen"
    Private m_CommandAbschliessen As DelegateCommand(Of String)
    Public ReadOnly Property CommandAbschliessen As DelegateCommand(Of String)
        Get
            Return m_CommandAbschliessen
        End Get
    End Property
    ''' <summary>
    ''' Enabled only when OnCanSaveQualifications is true. The save reloads the table, so OnClose
    ''' then finds no pending changes and shows no save prompt.
    ''' </summary>
    Private Sub OnAbschliessen(ByVal param As String)
        OnSaveQualifications(Nothing)
        OnClose(Nothing)
    End Sub

#End Region

#Region "CloseOK"
    Private m_CommandClose As DelegateCommand(Of String)
    Public ReadOnly Property CommandClose
        Get
            Return m_CommandClose
        End Get
    End Property
    Private Sub OnClose(ByVal param As String)
        ' Asks only when there are valid unsaved additions or edits. Answering No leaves them
        ' unsaved, and the dialog still closes.
        If OnCanSaveQualifications(Nothing) Then
            If MsgBox("Möchten Sie die Änderungen speichern?", MsgBoxStyle.YesNo, "Speichern...") = MsgBoxResult.Yes Then
                OnSaveQualifications(Nothing)
            End If
        End If

        ' Both values are set before the OK event is raised, so they are already in place when it
        ' is handled.
        m_CloseOnOK = True
        m_DialogResult = True
        MyBase.RaiseOKEvent(Me, EventArgs.Empty)
    End Sub

#End Region
#Region "RejectChanges "
    Private m_CommandRejectChanges As DelegateCommand(Of String)
    Public ReadOnly Property CommandRejectChanges As DelegateCommand(Of String)
        Get
            Return m_CommandRejectChanges
        End Get
    End Property
    Private Sub OnRejectQualifiacations(ByVal param As String)
        ' Rolls back the in-memory edits and then reloads, so the view matches what is stored,
        ' including rows already removed through the delete command.
        Qualifications.Table.RejectChanges()
        LoadQualifications()
        ' The reloaded table has no pending changes, so this turns save, reject and finish off.
        m_CommandRejectChanges.RaiseCanExecuteChanged()
        m_CommandSaveQualifications.RaiseCanExecuteChanged()
        m_CommandClose.RaiseCanExecuteChanged()
        m_CommandAbschliessen.RaiseCanExecuteChanged()
    End Sub
#End Region
#Region " Save Def "
    Private m_CommandSaveQualifications As DelegateCommand(Of String)
    Public ReadOnly Property CommandSaveQualifications As DelegateCommand(Of String)
        Get
            Return m_CommandSaveQualifications
        End Get
    End Property
    ''' <summary>
    ''' GetChanges returns a copy of the pending rows, so each keeps its Added or Modified state
    ''' while the loop sends it to DBLayerWI.
    ''' </summary>
    Private Sub OnSaveQualifications(ByVal param As String)
        '1. Geänderte Definitionen speichern
        For Each row As DataRow In Qualifications.Table.GetChanges(DataRowState.Modified Or DataRowState.Added).Rows

            If row.RowState = DataRowState.Added Then
                DBLayerWI.InsertMaintainDefinition(m_ds, row)
            ElseIf row.RowState = DataRowState.Modified Then
                DBLayerWI.UpdateQualification(m_ds, row)
            ElseIf row.RowState = DataRowState.Deleted Then
                DBLayerWI.DeleteQualification(m_ds, row.Item("ID"))
            End If
        Next
        ' Marks every row unchanged, so GetChanges returns Nothing until the next edit.
        Qualifications.Table.AcceptChanges()
        ' The reload gives the new rows the IDs they were stored under, so later edits update them.
        LoadQualifications()

    End Sub

#End Region
#Region " Delete Def "
    Private m_CommandDeleteQualification As DelegateCommand(Of String)
    Public ReadOnly Property CommandDeleteQualification As DelegateCommand(Of String)
        Get
            Return m_CommandDeleteQualification
        End Get
    End Property
    ''' <summary>
    ''' A row that already has an ID is removed from the data source at once. A row added in the
    ''' grid but never saved has a DBNull ID and is only removed from the table.
    ''' </summary>
    Private Sub OnDeleteQualifications(ByVal param As String)
        If SelectedQualification Is Nothing Then
            Exit Sub
        End If

        If SelectedQualification.Item("ID") IsNot DBNull.Value Then
            DBLayerWI.DeleteQualification(m_ds, SelectedQualification.Item("ID"))
        End If

        ' Save collects only Added and Modified rows, so this Deleted state is never sent by it.
        SelectedQualification.Row.Delete()
    End Sub

#End Region
#Region " CanCommand"
    ''' <summary>
    ''' Gives True only when at least one row is added or modified and none of them has a row error.
    ''' For example, two edited rows where one has a column error set give False, and no edits at
    ''' all also give False.
    ''' </summary>
    Private Function OnCanSaveQualifications(ByVal param As String) As Boolean
        Dim changes As DataTable = Qualifications.Table.GetChanges(DataRowState.Added Or DataRowState.Modified)
        If changes IsNot Nothing Then
            For Each row As DataRow In changes.Rows
                If row.HasErrors Then
                    Return False
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function
    Private Function OnCanRejectQualificationsChanges(ByVal param As String) As Boolean
        If Qualifications.Table.GetChanges(DataRowState.Added Or DataRowState.Modified) IsNot Nothing Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Always False, so the delete command stays disabled wherever it is bound.
    ''' </summary>
    Private Function OnCanDeleteQualifications(ByVal param As String) As Boolean
        Return False
    End Function
    Private Function OnCanClose(ByVal param As String) As Boolean
        Return True
    End Function
    Private Function OnCanAbschliessen(ByVal param As String) As Boolean
        Return OnCanSaveQualifications(Nothing)
    End Function
#End Region

#End Region
End Class
