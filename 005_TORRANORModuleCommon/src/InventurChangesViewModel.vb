' Loads the change rows of one inventory element, identified by ElementUid, into a DataView for
' the changes dialog. Setting ElementUid, the Reload command, and the TORRANOR_Object_Edit or
' TORRANOR_Object_View commands each re-run QueryElementChanges. That method reads the rows
' through DBLayerInventar using the shared data source.
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Commands
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports ISH.Wpf.Controls.VTreeView
Imports TORRANOR.Framework.Core
Imports System.Data

Public Class InventurChangesViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase

    Dim m_PluginManager As PlugInManager


    Dim m_ElementChanges As DataView
    Dim m_SelectedElementChange As DataRowView
    Dim m_ElementUid As System.Guid

    Public Property ElementChanges As DataView
        Get
            Return m_ElementChanges
        End Get
        Set(value As DataView)
            m_ElementChanges = value
            OnPropertyChanged("ElementChanges")
        End Set
    End Property
    Public Property SelectedElementChange As DataRowView
        Get
            Return m_SelectedElementChange
        End Get
        Set(value As DataRowView)
            m_SelectedElementChange = value
            OnPropertyChanged("SelectedElementChange")
        End Set
    End Property

    Public Property ElementUid As System.Guid
        Get
            Return Me.m_ElementUid
        End Get
        Set(value As System.Guid)
            ' Any assignment reloads, even with the same Guid; assigning Guid.Empty clears
            ' ElementChanges.
            m_ElementUid = value
            Relaod()
        End Set
    End Property
    Public Sub New(Container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource, pm As PlugInManager)
        MyBase.New(eventaggregator, appSpace, Container, ds)
        m_PluginManager = pm

        ' The command registered as Reload runs Relaod, which in turn runs QueryElementChanges.
        MyBase.RegisterCommand(Of Object)("Reload", AddressOf Relaod)
        ' ElementUid is still Guid.Empty at this point, so this call only sets ElementChanges to
        ' Nothing.
        QueryElementChanges()
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        ' Only the edit and view object commands trigger a reload; all other command names fall
        ' through without effect.
        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                QueryElementChanges()
            Case Else
        End Select
    End Sub

    Friend Sub Relaod()
        QueryElementChanges()
    End Sub


    Private Sub QueryElementChanges()
        Try
            ' Guid.Empty means no element is chosen, so the view is cleared instead of querying.
            If Not Me.ElementUid = Guid.Empty Then
                Dim dtChanges = Framework.Core.ModuleLayers.ITDoc.DBLayerInventar.LoadInventurElementChanges(m_ds, Me.ElementUid)
                Me.ElementChanges = dtChanges.DefaultView
            Else
                ElementChanges = Nothing
            End If

        Catch ex As Exception
            ' Errors are reported through LogHandler.ShowError and not rethrown, so ElementChanges
            ' keeps whatever it held before.
            ISH.LogHandler.ShowError(GetType(InventurListeViewModel), "Fehler beim Laden der Änderungen.", ex)
        End Try
    End Sub


End Class
