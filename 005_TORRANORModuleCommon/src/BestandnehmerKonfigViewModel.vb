' Loads a configuration table through DBLayerSchilder, exposes it as a bindable view and writes
' row edits straight back to the data source. The constructor stores the data source and loads at
' once, and the reload command runs the same load again. Each load attaches a RowChanged handler
' to the table it returns, so grid changes are saved without a separate save step.
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands

Public Class BestandnehmerKonfigViewModel
    Inherits ViewModelBase

    Private m_Bestandnehmer As System.Data.DataView
    Public Property Bestandnehmer() As System.Data.DataView
        Get
            Return m_Bestandnehmer
        End Get
        Set(ByVal value As System.Data.DataView)
            m_Bestandnehmer = value
            OnPropertyChanged("Bestandnehmer")
        End Set
    End Property

    Private m_IsTable As Boolean
    Public Property IsTable() As Boolean
        Get
            Return m_IsTable
        End Get
        Set(ByVal value As Boolean)
            m_IsTable = value
            OnPropertyChanged("IsTable")
        End Set
    End Property
    Public Sub New(ByVal ds As ISHDataSource)
        m_ds = ds

        LoadBestandnehmer()
    End Sub

    Public Sub LoadBestandnehmer()
        Dim tab As DataTable

        tab = DBLayerSchilder.SelectBestandnehmerConfig(m_ds)
        Me.Bestandnehmer = tab.DefaultView

        AddHandler tab.RowChanged, AddressOf OnBestandnehmerRowChaned

        Me.IsTable = DBLayerSchilder.IsBestandnehmerTable(m_ds)
    End Sub

    Private Sub OnBestandnehmerRowChaned(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' Only Change and Add are written back; deletes and other row actions reach this handler
        ' but are ignored.
        If e.Action = DataRowAction.Change Then
            DBLayerSchilder.UpdateBestandnehmer(m_ds, e.Row)
        ElseIf e.Action = DataRowAction.Add Then
            DBLayerSchilder.InsertBestandnehmer(m_ds, e.Row)
        End If
    End Sub

#Region "Commands"
    Private m_CommandReloadBest As New DelegateCommand(Of Object)(AddressOf OnReloadBest, AddressOf OnCanReloadBest)
    Public ReadOnly Property CommandReloadBest() As DelegateCommand(Of Object)
        Get
            Return m_CommandReloadBest
        End Get
    End Property

    Private Sub OnReloadBest(ByVal param As Object)
        Me.LoadBestandnehmer()
    End Sub

    ''' <summary>
    ''' Always True, so the reload command is never disabled.
    ''' </summary>
    Private Function OnCanReloadBest(ByVal param As Object) As Boolean
        Return True
    End Function
#End Region
End Class
