' Dialog for choosing an object type and editing the rows that DBLayerMGD.SelectMGDListPosByTypeId
' returns for it. The type selector shown in contentTypes is watched: when its content changes,
' its view model's PropertyChanged is hooked, and each notification reads SelectedType, stores its
' ObjectType and reloads dgArb. Rows added from the menu or edited in the grid stay pending in
' m_dtArbeitsschritte until Button_Click writes inserts, updates and deletes and accepts the
' changes. OK and Cancel both raise the close event, but only OK sets the dialog result.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.ModuleLayers
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH.IPI
Imports ISH.Wpf.Controls
Imports ISH.XMLStructure
Imports System.ComponentModel

Public Class MGDArbeitsschritteToType
    Inherits TORRANOR.Framework.Core.DialogUIPart


    Private m_ds As ISHDataSource
    Private m_container As UnityContainer
    Private m_SelectedObjectType As TORRANOR.Framework.Core.ObjectType
    Private m_dtArbeitsschritte As DataTable 'Arbeitsschritte abhängig von Vorgangstyp

    Public Sub New(ByVal ds As ISHDataSource, ByVal container As IUnityContainer)
        InitializeComponent()


        Dim m_TORRANORApp As TORRANOR.Framework.Core.ApplicationSpace = container.Resolve(Of TORRANOR.Framework.Core.ApplicationSpace)()
        Dim m_eventaggregator As IEventAggregator = container.Resolve(Of IEventAggregator)()

        m_container = container
        m_ds = ds

        ' False keeps a weak subscriber reference, so the aggregator does not keep this dialog alive.
        m_eventaggregator.GetEvent(Of TORRANOR.Framework.Core.Events.CommandExecutedEvent).Subscribe(
                       AddressOf OnCommandExecuted, False)

        ' Walks the command history from newest to oldest and replays only the most recent view or
        ' edit entry, always passing the TORRANOR_Object_View command whichever of the two keys
        ' matched.
        For i As Integer = m_TORRANORApp.CommandHistory.Count - 1 To 0 Step -1
            Select Case CType(m_TORRANORApp.CommandHistory(i).Key, String)
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    OnCommandExecuted(New CommandExecutedEventArgs(m_TORRANORApp.CommandHistory(i).Value, m_TORRANORApp.GetCommand("TORRANOR_Object_View")))
                    Exit For
            End Select
        Next
    End Sub

    Public Sub OnCommandExecuted(e As CommandExecutedEventArgs)

        Select Case e.Command.Name
            Case "TORRANOR_Object_View"
            Case "TORRANOR_Object_Edit"

        End Select


    End Sub

    Private Sub MTResponsibles_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim dpd As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(ContentControl.ContentProperty, GetType(ContentControl))
        ' Removing before adding keeps exactly one handler registered even when Loaded fires more
        ' than once.
        dpd.RemoveValueChanged(contentTypes, AddressOf OnMyContentChanged)
        dpd.AddValueChanged(contentTypes, AddressOf OnMyContentChanged)
    End Sub

    Private Sub MTResponsibles_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Dim dpd As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(ContentControl.ContentProperty, GetType(ContentControl))
        ' The descriptor holds a strong reference to the handler, so it is detached on unload to
        ' let the dialog be collected.
        dpd.RemoveValueChanged(contentTypes, AddressOf OnMyContentChanged)
    End Sub

    Private Sub OnMyContentChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not contentTypes.Content Is Nothing Then
            If TypeOf contentTypes.Content Is FrameworkElement Then
                Dim frel = CType(contentTypes.Content, FrameworkElement)
                Dim vm = TryCast(frel.DataContext, TORRANOR.Framework.Core.ViewModelBase)
                ' Each content change hooks the new content's view model, so every property it
                ' raises ends up in OnTypeSelectorPropertyChanged.
                AddHandler vm.PropertyChanged, AddressOf OnTypeSelectorPropertyChanged
            End If
        End If
    End Sub

    Private Sub OnTypeSelectorPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Reset first so missing content or a Nothing SelectedType leaves no type selected and
        ' LoadArbeitsschritte clears the grid.
        m_SelectedObjectType = Nothing
        If Not contentTypes.Content Is Nothing Then
            If TypeOf contentTypes.Content Is FrameworkElement Then
                ' DataContext is typed Object, so SelectedType and ObjectType are resolved by late
                ' binding at run time.
                Dim res = CType(contentTypes.Content, FrameworkElement).DataContext.SelectedType
                If Not res Is Nothing Then
                    m_SelectedObjectType = res.ObjectType
                End If
            End If
        End If
        LoadArbeitsschritte()
    End Sub

    Private Sub LoadArbeitsschritte()
        If m_SelectedObjectType Is Nothing Then
            dgArb.ItemsSource = Nothing
            Exit Sub
        End If
        ' Replaces the table outright, so unsaved changes made for the previous type are
        ' discarded.
        m_dtArbeitsschritte = DBLayerMGD.SelectMGDListPosByTypeId(m_ds, m_SelectedObjectType.TypeId)
        dgArb.ItemsSource = m_dtArbeitsschritte.DefaultView

    End Sub

    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)
        If m_SelectedObjectType Is Nothing Then
            Exit Sub
        End If
        Dim nrow As DataRow
        nrow = m_dtArbeitsschritte.NewRow
        ' The table always exists here, since a type is only set just before LoadArbeitsschritte
        ' fills it; e.g. TypeId 42 gives "@typeid_42", and the row stays Added until Button_Click
        ' saves it.
        nrow("fkenn_id") = "@typeid_" & m_SelectedObjectType.TypeId.ToString
        m_dtArbeitsschritte.Rows.Add(nrow)

    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        If m_dtArbeitsschritte Is Nothing Then
            Exit Sub
        End If
        For Each lRow As DataRow In m_dtArbeitsschritte.Rows
            Select Case lRow.RowState
                Case DataRowState.Added, DataRowState.Modified
                    DBLayerMGD.InsertUpdatePruefPos(m_ds, lRow)
                Case DataRowState.Deleted
                    ' Deleted rows have no current version, so guid is read from the Original
                    ' version; rows whose original guid is empty are not sent to DeletePruefPos.
                    If lRow("guid", DataRowVersion.Original).ToString <> System.String.Empty Then
                        DBLayerMGD.DeletePruefPos(m_ds, CType(lRow("guid", DataRowVersion.Original), Guid))
                    End If
            End Select
        Next
        ' Reached only after every row was written; an exception from DBLayerMGD leaves all row
        ' states pending.
        m_dtArbeitsschritte.AcceptChanges()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        m_DialogResult = True
        RaiseDialogCloseEvent(Me, EventArgs.Empty)

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)

        ' Closes without setting m_DialogResult.
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub
End Class
