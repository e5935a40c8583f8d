' Lets a user view, add and delete the lookup values stored under one Path, using a value list, a
' text box and add, delete and close buttons. The data source comes in through the constructor,
' and Path must be set before Loaded fires, because the Loaded handler calls LoadData to query the
' values for that Path. Each add or delete writes through the data layer and then reloads the
' whole list.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports ISH.XMLStructure
Imports System.Data
Imports TORRANOR.Framework.Core

Namespace UI

Public Class LookupManager
    Private m_ds As ISHDataSource

    Private m_AppSpace As ApplicationSpace

    Public Property Path As String

    Public Sub New(appSpace As ApplicationSpace, ds As ISHDataSource)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_ds = ds
        m_AppSpace = appSpace
    End Sub

    Sub LoadData()

        ' The query runs again on every call, so after each change the list shows the stored state
        ' instead of being patched in place.
        Dim dtValues As DataView = ModuleLayers.ITDoc.DBLayerITDoc.SelectLookupValuesDataView(m_ds, Path)
        lstValues.ItemsSource = dtValues
        lstValues.DisplayMemberPath = "VALUE"
        ' Binding SelectedValuePath to LOOKUPID is what lets cmdDel_Click read the record id
        ' straight from SelectedValue.
        lstValues.SelectedValuePath = "LOOKUPID"

    End Sub

    Private Sub txtValue_TextChanged_1(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs)
        ' Any non-empty text enables Add, including text that is only spaces.
        cmdAdd.IsEnabled = txtValue.Text <> [String].Empty
    End Sub

    Private Sub lstValues_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstValues.SelectionChanged
        cmdDel.IsEnabled = lstValues.SelectedIndex > -1
    End Sub

    Private Sub LookupManager_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        LoadData()
    End Sub

    Private Sub cmdAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdAdd.Click
        ModuleLayers.ITDoc.DBLayerITDoc.InsertLookupValue(m_ds, Path, txtValue.Text)
        txtValue.Clear()
        LoadData()
    End Sub

    Private Sub cmdDel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdDel.Click
        ' Delete is only enabled while a row is selected, so SelectedValue holds that row's
        ' LOOKUPID here.
        ModuleLayers.ITDoc.DBLayerITDoc.DeleteLookupValue(m_ds, CInt(lstValues.SelectedValue))
        LoadData()
    End Sub

    Private Sub cmdClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub
End Class

End Namespace
