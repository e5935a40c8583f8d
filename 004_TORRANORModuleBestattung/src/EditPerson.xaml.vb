' Code-behind for a WPF form that edits one person row bound as a DataRowView. The constructor
' fills the salutation, person-type, burial-type and undertaker combo boxes, and it removes report
' menu entries that the property service blacklists. When the DataContext changes, the form is
' enabled or disabled, the row is cached in m_DC, and tab indices are reset. Editing either name
' box checks the row's own table for another row with the same combined name. Choosing a burial
' type reloads the dependent subtype list.
Imports System.Linq
Imports System.Collections.Generic
Imports System.Data
Imports TORRANOR.Framework.Core
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.XMLStructure
Imports ISH.PropertyService

Public Class EditPerson

    Private WithEvents m_DC As DataRowView = Nothing
    ''' <summary>
    ''' Only these report headers can stay in ReportsMenu; a menu item whose header is not listed
    ''' here is always removed.
    ''' </summary>
    Private ReadOnly PossibleReports As New List(Of String) From {"Bestattung", "Grabpflege", "Rechnung", "Grabräumung", "Grabbepflanzung", "Grabschmuck"}


    Public Sub New()

        InitializeComponent()
        ' The key "o" marks the "please choose" entry, while "W" and "M" are the stored salutation
        ' codes.
        Dim dictAnrede As Dictionary(Of String, String) = New Dictionary(Of String, String)
        dictAnrede.Add("o", "Bitte wählen...")
        dictAnrede.Add("W", "Frau")
        dictAnrede.Add("M", "Herr")
        cmbAnrede.ItemsSource = dictAnrede

        Dim dictPersTypes As New Dictionary(Of Guid, String)
        dictPersTypes.Add(New Guid("00000000-0000-0000-0009-000000000100"), "Bitte wählen...")
        dictPersTypes.Add(Bestattung.AssignTypes.Kunde, "Kunde")
        dictPersTypes.Add(Bestattung.AssignTypes.Interessent, "Interessent")
        dictPersTypes.Add(Bestattung.AssignTypes.Bestatteter, "Bestatteter")
        cmbPersTypes.ItemsSource = dictPersTypes

        LoadBestattungsart()
        FillBestatter()

        'Hauptmenu laden
        Dim BlacklistedReports() As String = ISH.PropertyService.Get(Of String)("RKVView.Bestattung.BlacklistedReports", String.Empty).Split(","c)
        ' For example, a property value of "Rechnung,Grabschmuck" leaves the other four reports
        ' visible.
        Dim WhitelistedReports As List(Of String) = PossibleReports.Except(BlacklistedReports).ToList()

        ' Items to remove are collected first, because removing from ReportsMenu.Items while
        ' enumerating it would invalidate the enumerator.
        Dim DeleteMenuItems As New List(Of MenuItem)
        For Each MenuItem As Object In ReportsMenu.Items
            If Not WhitelistedReports.Contains(MenuItem.Header) Then
                DeleteMenuItems.Add(MenuItem)
            End If
        Next
        DeleteMenuItems.ForEach(AddressOf ReportsMenu.Items.Remove)

    End Sub

    ''' <summary>
    ''' Inserts a row with ID 0 and "Keine Eingabe" at position 0, so the empty choice is always
    ''' listed first.
    ''' </summary>
    Private Sub AddLeerWert(dt As DataTable, IDCol As String, VALUECol As String)
        Dim NewRow = dt.NewRow
        NewRow(IDCol) = 0
        NewRow(VALUECol) = "Keine Eingabe"
        dt.Rows.InsertAt(NewRow, 0)
    End Sub

    Private Sub LoadBestattungsart()
        Dim Data As DataView = DBLayerLookup.SelectLookupValuesDataView(BestMainViewModel.DS, "BEST_ART", "LOOKUP_VALUES")
        AddLeerWert(Data.Table, "LOOKUPID", "VALUE")
        cmbBestArt.ItemsSource = Data
    End Sub

    Private Sub LoadBestattungssubart()
        ' A LOOKUPID of 0 is the inserted empty row, so choosing it clears and disables the
        ' subtype box.
        If cmbBestArt.SelectedItem IsNot Nothing AndAlso cmbBestArt.SelectedItem("LOOKUPID") > 0 Then
            ' Subtypes live in a lookup group named after the parent ID; for example, LOOKUPID 3
            ' reads "BEST_ART_3".
            Dim Data As DataView = DBLayerLookup.SelectLookupValuesDataView(BestMainViewModel.DS, "BEST_ART_" & cmbBestArt.SelectedItem("LOOKUPID"), "LOOKUP_VALUES")
            AddLeerWert(Data.Table, "LOOKUPID", "VALUE")

            ' The inserted empty row counts as one, so the box is enabled only when at least one
            ' real subtype exists.
            If Data.Count > 1 Then
                cmbBestSubArt.ItemsSource = Data
                cmbBestSubArt.IsEnabled = True
            Else
                cmbBestSubArt.ItemsSource = Nothing
                cmbBestSubArt.IsEnabled = False
            End If
        Else
            cmbBestSubArt.ItemsSource = Nothing
            cmbBestSubArt.IsEnabled = False
        End If
    End Sub
    Private Sub FillBestatter()
        Dim dt As DataTable = DBLayer.GetBestatter(BestMainViewModel.DS)
        Dim dict As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
        ' ID 0 is reserved for the placeholder, and Dictionary.Add throws if an undertaker row
        ' also has ID 0 or if two rows share an ID.
        dict.Add(0, "Bitte auswählen...")
        For Each dr In dt.Rows
            dict.Add(dr("ID"), dr("Firmenname") + " (" + dr("Ansprechpartner") + ")")
        Next
        cmbBestatter.ItemsSource = dict
    End Sub
    Private Sub EditPerson_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If DataContext IsNot Nothing Then
            IsEnabled = True
            If TypeOf DataContext Is DataRowView Then
                m_DC = CType(DataContext, DataRowView)

                Dim j As Integer = m_DC.DataView.Table.Rows.IndexOf(m_DC.Row)
                SetTabIndex(j + 1, LayoutRoot)
            End If
        Else
            IsEnabled = False
            m_DC = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Walks nested panels recursively and sets every Control whose TabIndex is below
    ''' Integer.MaxValue to 0; controls left at Integer.MaxValue keep that value.
    ''' </summary>
    Private Sub SetTabIndex(RowIndex As Integer, Parent As System.Windows.Controls.Panel)
        For Each child As UIElement In Parent.Children
            If TypeOf child Is Control Then
                Dim ctrl As Control = child
                If ctrl.TabIndex < Integer.MaxValue Then
                    ctrl.TabIndex = 0
                End If
            ElseIf TypeOf child Is Panel Then
                SetTabIndex(RowIndex, child)
            End If
        Next
    End Sub
    Private Sub EditPerson_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If btnDelete.Command IsNot Nothing Then
            ' Makes the delete command re-evaluate CanExecute now that the form is loaded, so the
            ' button's enabled state is current.
            CType(btnDelete.Command, Microsoft.Practices.Prism.Commands.DelegateCommand(Of System.Data.DataRowView)).RaiseCanExecuteChanged()
        End If
    End Sub

    Private Sub Name_Changed(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs)
        ' Builds a DataTable.Select filter such as NAME='O''Brien Anna' AND HID<>'…', doubling
        ' single quotes so they survive the expression syntax. The current row is excluded by its
        ' HID.
        If Me.m_DC.DataView.Table.Select("NAME='" + Me.txtFNAM.Text.Replace("'", "''") + " " + Me.txtVNAM.Text.Replace("'", "''") + "' AND HID<>'" + Me.m_DC.Item("HID").ToString().Replace("'", "''") + "'").Length > 0 Then
            ' A duplicate is flagged only for rows that have been added or edited, so rows loaded
            ' unchanged never show the warning.
            If Not (Me.m_DC.Row.RowState = DataRowState.Unchanged) Then
                imgDoubleName.Visibility = Visibility.Visible
            Else
                imgDoubleName.Visibility = Visibility.Collapsed
            End If
        Else
            imgDoubleName.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub cmbBestArt_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        LoadBestattungssubart()
    End Sub


End Class
