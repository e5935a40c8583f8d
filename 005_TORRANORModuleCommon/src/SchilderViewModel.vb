' Shows the signs attached to the selected element as an editable list and writes each committed
' row change back through DBLayerSchilder. Signs and sign types load only after a CommandExecuted
' notification, while Bestandnehmer loads in the constructor. Edits reach Save through the table's
' RowChanged handler. m_RejectEvents is the shared switch that the load, create, save and delete
' code raises around its own row changes, so those changes do not re-enter Save. After each save
' the annotations are reloaded and the TORRANOR_SaveHinweisschilder command runs.
Option Strict Off

Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.Presentation.View
Imports TORRANOR.Framework.Core.Presentation.ViewModel
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity

Public Class SchilderViewModel
    Inherits ViewModelBase


#Region "Member variables"

    Private m_Schilder As DataView
    Private m_SchilderTypen As DataView
    ''' <summary>
    ''' Maps sign type ID to NAME. LoadSchilderTypen fills it, and OnCreateNew reads it to set ART.
    ''' </summary>
    Private m_SchilderTypenDict As Dictionary(Of Integer, String)
    Private m_SelectedSchild As DataRowView
    Private m_Anmerkungen As List(Of String)
    Private m_Bestandnehmer As DataView

    Private m_ShowInactive As Boolean = True
    Private m_ShowActive As Boolean = True

    ''' <summary>
    ''' While True, OnSchildRowChanged ignores row changes, so changes made by this class itself are
    ''' not saved a second time.
    ''' </summary>
    Private m_RejectEvents As Boolean

#End Region

#Region "Properties"

    Public Property Schilder() As DataView
        Get
            Return m_Schilder
        End Get
        Set(ByVal value As DataView)
            m_Schilder = value
            OnPropertyChanged("Schilder")
        End Set
    End Property

    Public Property SchilderTypen() As DataView
        Get
            Return m_SchilderTypen
        End Get
        Set(ByVal value As DataView)
            m_SchilderTypen = value
            OnPropertyChanged("SchilderTypen")
        End Set
    End Property

    Public Property SelectedSchild() As DataRowView
        Get
            Return m_SelectedSchild
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedSchild = value
            OnPropertyChanged("SelectedSchild")
            ' Whether delete is allowed depends on the selected row, so OnCanDelete must be
            ' queried again on every selection change.
            Me.CommandDelete.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property Anmerkungen() As List(Of String)
        Get
            Return m_Anmerkungen
        End Get
        Set(ByVal value As List(Of String))
            m_Anmerkungen = value
            OnPropertyChanged("Anmerkungen")
        End Set
    End Property

    Public Property Bestandnehmer() As DataView
        Get
            Return m_Bestandnehmer
        End Get
        Set(ByVal value As DataView)
            m_Bestandnehmer = value
            OnPropertyChanged("Bestandnehmer")
        End Set
    End Property

    Public Property ShowInactive() As Boolean
        Get
            Return m_ShowInactive
        End Get
        Set(value As Boolean)
            m_ShowInactive = value
            OnPropertyChanged("ShowInactive")
            ' Each toggle reloads at once. Both flags are passed to SelectSchilderActive to choose
            ' which signs are listed.
            LoadSchilder()
        End Set
    End Property

    Public Property ShowActive() As Boolean
        Get
            Return m_ShowActive
        End Get
        Set(value As Boolean)
            m_ShowActive = value
            OnPropertyChanged("ShowActive")
            LoadSchilder()
        End Set
    End Property

#End Region

#Region "Construction and Initialization"

    Public Sub New(container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        'Commands
        m_CommandCreateNew = New DelegateCommand(Of Object)(AddressOf OnCreateNew, AddressOf OnCanCreateNew)
        m_CommandDelete = New DelegateCommand(Of DataRowView)(AddressOf OnDelete, AddressOf OnCanDelete)

        ' Only Bestandnehmer loads here. Types and signs wait for the first command notification,
        ' when an element can be known.
        LoadBestandnehmer()
    End Sub

#End Region

#Region "Daten laden"

    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Reloads on an edit or view command, and also on any other command once an element is
        ' selected.
        If e.Command.Name = "TORRANOR_Object_Edit" OrElse _
            e.Command.Name = "TORRANOR_Object_View" OrElse _
            Me.m_SelectedElement IsNot Nothing Then
            LoadSchilderTypen()
            LoadSchilder()

        End If
    End Sub

    Private Sub LoadSchilderTypen()
        SchilderTypen = DBLayerSchilder.SelectSchilderTypen(m_ds).DefaultView

        'Dictionary aktualisieren
        m_SchilderTypenDict = New Dictionary(Of Integer, String)

        For Each row In SchilderTypen
            ' Dictionary.Add throws on a repeated ID, so the sign types must have unique IDs.
            m_SchilderTypenDict.Add(row("ID"), row("NAME"))
        Next
    End Sub


    Private Sub LoadSchilder()

        ' Without a selected element there is no HID to query, so the current list stays as it is.
        If Me.m_SelectedElement Is Nothing Then Return

        'Handler entfernen!!!!
        m_RejectEvents = True

        'Schilder des Pfeilers laden
        Dim dt As DataTable = DBLayerSchilder.SelectSchilderActive(m_ds, Me.m_SelectedElement.HID.ToString, Me.ShowInactive, Me.ShowActive)

        'Handler hinzufügen, falls etwas geändert wird ....
        AddHandler dt.RowChanged, AddressOf OnSchildRowChanged
        ' The handlers go on the freshly queried table each time, so only the table currently
        ' shown feeds Save.
        AddHandler dt.RowChanging, AddressOf OnSchildRowChanging

        Schilder = dt.DefaultView

        m_RejectEvents = False

    End Sub


    Private Sub LoadAnmerkungen()
        Anmerkungen = DBLayerSchilder.SelectAnmerkungen(m_ds)
    End Sub

    Private Sub LoadBestandnehmer()
        Bestandnehmer = DBLayerSchilder.SelectBestandnehmer(m_ds).DefaultView
    End Sub

#End Region

#Region "Schild speichern"
    Private Sub OnSchildRowChanging(sender As Object, e As DataRowChangeEventArgs)
    End Sub

    Private Sub OnSchildRowChanged(sender As Object, e As DataRowChangeEventArgs)
        ' Forwards a row change to Save unless one of the guarded operations is running.
        If Not Me.m_RejectEvents Then
            Me.Save(e.Row())
        End If
    End Sub


    Private Sub Save(dr As DataRow)

        ' AcceptChanges below raises RowChanged itself. The flag keeps that event from calling
        ' Save again, and Finally clears the flag even when saving throws.
        m_RejectEvents = True

        Try
            DBLayerSchilder.SaveSchild(m_ds, dr)
            dr.AcceptChanges()
            LoadAnmerkungen()

            'Symbole in Zeichnung aktualisieren
            AppSpace.GetCommand("TORRANOR_SaveHinweisschilder").Execute(Nothing)
        Finally
            m_RejectEvents = False
        End Try

    End Sub
#End Region

#Region "Neues Schild anlegen"

    Private m_CommandCreateNew As DelegateCommand(Of Object)
    Public ReadOnly Property CommandCreateNew() As DelegateCommand(Of Object)
        Get
            Return m_CommandCreateNew
        End Get
    End Property

    Private Sub OnCreateNew(param As Integer)

        m_RejectEvents = True
        ' Needs LoadSchilder and LoadSchilderTypen to have run first. A type number that is not in
        ' the dictionary makes the lookup throw.
        Dim row As DataRow = Schilder.Table.NewRow
        row("PFEILER") = m_SelectedElement.HID.ToString
        row("TYP") = param
        row("ART") = m_SchilderTypenDict(param)


        ' Worked example: param 4 gives Exclude True and param 3 gives False. Only types 2 and 4
        ' are excluded.
        If param = 2 Or param = 4 Then
            row("Exclude") = True
        Else
            row("Exclude") = False
        End If

        ' Adding raises RowChanged while the flag is set, so the handler skips it and the explicit
        ' Save below stores the row exactly once.
        Schilder.Table.Rows.Add(row)
        m_RejectEvents = False

        Save(row)

    End Sub

    Private Function OnCanCreateNew(param As Object) As Boolean
        Return True

    End Function
#End Region

#Region "Schild löschen"
    Private m_CommandDelete As DelegateCommand(Of DataRowView)

    Public ReadOnly Property CommandDelete() As DelegateCommand(Of DataRowView)
        Get
            Return m_CommandDelete
        End Get
    End Property

    Private Sub OnDelete(param As DataRowView)
        If MsgBox("Soll das ausgewählte Schild wirklich gelöscht werden?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Schild löschen...") = MsgBoxResult.Yes Then
            'Soft Delete ....
            param("STATE") = 20
            m_RejectEvents = True
            param.Delete()
            param.DataView.Table.AcceptChanges()
            m_RejectEvents = False

        End If

    End Sub

    Private Function OnCanDelete(param As DataRowView) As Boolean
        ' Delete is offered only for a selected row that has no pending changes and whose STATE is
        ' 10.
        If param IsNot Nothing AndAlso (param.Row.RowState = DataRowState.Unchanged And param.Row("STATE") = 10) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

End Class
