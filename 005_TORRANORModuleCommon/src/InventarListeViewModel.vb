Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports Microsoft.Practices.Prism.Events
Imports ISH.PlugInLib
Imports ISH.Wpf.Common
Imports System.Windows
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Imports System.Collections.Generic
Imports ISH.LogHandler

Public Class InventarListeViewModel
    Inherits ViewModelBase

    Private m_PluginManager As PlugInManager
    Private m_Inventar As DataView
    Private m_SelectedInventar As DataRowView
    Private m_SelectInTreeCommand As UICommand
    Private m_SelectedInventarEntry As PIDXEntry

#Region "Properties"
    ''' <summary>
    ''' Die vom aktuell ausgewählten Element zurückgegebene liste der verschiedenen Geräte
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Inventar() As DataView
        Get
            Return m_Inventar
        End Get
        Set(value As DataView)
            m_Inventar = value
            OnPropertyChanged("Inventar")
        End Set
    End Property

    ''' <summary>
    ''' Das aktuell ausgewählte Inventar
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SelectedInventar() As DataRowView
        Get
            Return m_SelectedInventar
        End Get
        Set(value As DataRowView)
            m_SelectedInventar = value
            If Not value Is Nothing Then
                ' The selected row's HID is resolved to its entry. A null selection clears the
                ' entry.
                m_SelectedInventarEntry = DataElements.SelectElement(m_ds, New HID(value("HID").ToString), "")
            Else
                m_SelectedInventarEntry = Nothing
            End If
            ' Commands are re-evaluated before the change is announced, so bound buttons follow
            ' the new selection.
            RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedInventar")
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New(ByVal Container As IUnityContainer, _
                    ByVal appSpace As ApplicationSpace, _
                    eventaggregator As IEventAggregator, _
                    ds As ISHDataSource, _
                    pm As PlugInManager)
        MyBase.New(eventaggregator, appSpace, Container, ds)
        m_PluginManager = pm

        'UICommands
        RegisterCommand(Of Object)("SelectGeraetCommand", AddressOf OnSelectGeraet, AddressOf OnCanSelectGeraet)
        RegisterCommand(Of Object)("FilterChangedCommand", AddressOf OnFilterChanged)

    End Sub
#End Region 'Constructors

    ''' <summary>
    ''' Wird aufgerufen, wenne eine Methode (Command) erfolgreich ausgeführt worden ist
    ''' </summary>
    ''' <param name="e">Argumente</param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        'Bestimmten Commands ausführen, wenn Methode erfolgreich ausgeführt worden ist
        Select Case e.Command.Name
            ' An edit or view of an object can change the list, so it is read again after either
            ' command.
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                QueryInventar(False)
            Case Else
                'Do nothing
        End Select
    End Sub

   
    ''' <summary>
    ''' Liest die Geräteliste neu ein
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub UpdateGeraete()
        QueryInventar(True)
    End Sub
    ''' <summary>
    ''' Geräteliste einlesen
    ''' </summary>
    ''' <param name="Force">Verhindert einen Reload</param>
    ''' <remarks></remarks>
    Private Sub QueryInventar(ByVal Force As Boolean)
        Try
            ' Without a selected element or with an empty RkvId nothing is loaded, and Inventar
            ' keeps its previous view.
            If Not m_SelectedElement Is Nothing AndAlso m_SelectedElement.RkvId <> String.Empty Then
                Dim aView As DataTable
                aView = DBLayerInventar.SelectInventoryList(m_ds, m_SelectedElement.RkvId)

                Dim deleteColleciton As List(Of DataRow) = New List(Of DataRow)
                ' Rows are collected first and removed in a second loop, because removing from
                ' Rows while enumerating it throws.
                For Each newRow As DataRow In aView.Rows
                    ' Only rows whose HID the security provider reports as assigned to the current
                    ' user stay in the list.
                    If (Not m_AppSpace.SecurityProvider.IsHidAssigned(New HID(newRow("HID").ToString))) Then
                        deleteColleciton.Add(newRow)
                    End If
                Next

                For Each element As DataRow In deleteColleciton
                    aView.Rows.Remove(element)
                Next

                ' Marks the remaining rows as unchanged before the table is handed to the view.
                aView.AcceptChanges()

                ' View setzen
                Inventar = aView.DefaultView

                Filter()
                'UICommands aktuallisieren
                RaiseCanExecuteChanged()
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so a failed load leaves the previous list in place.
            LogError(GetType(InventarListeViewModel), "Fehler beim Laden der Geräte.", ex)
        End Try
    End Sub

    Private Sub OnFilterChanged(param As Object)
    End Sub

    Public ReadOnly Property ManualFilter() As String
        Get
            Return m_ManualFilter
        End Get
    End Property

    ''' <summary>
    ''' Reagiert auf Veränderungen in den Datenzeilen, resp. den Filtereinstellungen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param><remarks>
    ''' - die Datazeile muss bekannt sein
    ''' - die Suche nach Dokumenten muss getriggert werden
    ''' </remarks>
    Private Sub OnFilterStatesChanged(sender As System.Object, e As System.Data.DataRowChangeEventArgs)
        Filter()
    End Sub

    Private m_ManualFilter As Object
    Public Sub Filter()

    End Sub

    ''' <summary>
    ''' Selectiert das entsprechende Objekt im Objekt-Baum
    ''' </summary>
    ''' <param name="param"></param>
    ''' <remarks></remarks>
    Private Sub OnSelectGeraet(param As Object)
        If Not SelectedInventar Is Nothing Then
            ' The selected row must have an HID column.
            Dim Dokument As PIDXViewEntry = DataElements.SelectElement(m_ds, New HID(Me.SelectedInventar("HID")), "PIDX_Inventar")
            Dim p As New SingleEntryCommandParameter(Dokument.HID.ToString, Dokument.GUID, Dokument)
            If m_SelectInTreeCommand Is Nothing Then
                ' The tree command is looked up once and then reused.
                m_SelectInTreeCommand = AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
            End If
            m_SelectInTreeCommand.Execute(p)
        End If
    End Sub
    Private Function OnCanSelectGeraet(param As Object) As Boolean
        Return True
    End Function
End Class
