' Lets the user pick a room HID by first choosing a version and then a room of that version.
' Loaded fills the version list and applies the HID passed in, or the HID looked up from a version
' Guid. Choosing a version refills the room list and selects its first room. OK and Cancel set
' NonModualDialogResult and close the window, and ToString returns the selected room value, or an
' empty string if none is selected.
Imports System.Windows
Imports ISH.Constants
Imports ISH.BLL

Partial Public Class RKVISelector
    Inherits Window


    Private m_ds As ISH.XMLStructure.ISHDataSource
    ''' <summary>
    ''' Guards cmbVersion_SelectionChanged so that nothing is filled before Loaded has run.
    ''' </summary>
    Private m_IsLoaded As Boolean = False
    Private m_HidToSelect As String
    ''' <summary>
    ''' Used instead of DialogResult, which WPF accepts only for windows opened with ShowDialog, so
    ''' callers of Show can still read the outcome.
    ''' </summary>
    Public Property NonModualDialogResult As System.Nullable(Of Boolean)


#Region "Constructors"
    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal hid As String)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        m_ds = ds
        m_HidToSelect = hid
    End Sub
    ''' <summary>
    ''' Resolves the HID of the given version first and then runs the same setup as the HID
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal versionUid As Guid)
        Me.New(ds, ModuleLayers.RKVI.DBLayerRKVI.GetHid(ds, versionUid))
    End Sub
#End Region
#Region "Private Methods"
    ''' <summary>
    ''' Order matters: selecting the version fires cmbVersion_SelectionChanged, which reloads the
    ''' rooms and picks the first one. Only afterwards is the requested room selected, overriding
    ''' that default. An empty HID leaves both lists unselected.
    ''' </summary>
    Private Sub SetHID(ByVal selectedHid As String)
        Dim actVersionHid As HID
        If selectedHid <> String.Empty Then
            actVersionHid = New HID(selectedHid).Version
            ' A HID without a version part leaves the version list untouched, so the room list
            ' stays empty and disabled.
            If actVersionHid <> CType(String.Empty, HID) Then
                Me.cmbVersion.SelectedValue = actVersionHid
            End If
            If selectedHid <> String.Empty Then
                Me.cmbRaeume.SelectedValue = selectedHid
            End If

        End If
    End Sub

    Private Sub FillVersionCombo(ByVal ds As ISH.XMLStructure.ISHDataSource)
        Me.cmbVersion.ItemsSource = ModuleLayers.RKVI.DBLayerRKVI.GetVersions(ds).DefaultView
    End Sub
    Private Sub FillRoomCombo(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal versionHid As String)
        Me.cmbRaeume.ItemsSource = ModuleLayers.RKVI.DBLayerRKVI.GetVersionRoomsHID(ds, versionHid).DefaultView
    End Sub

#End Region

#Region "Public Methods"
    Public Overrides Function ToString() As String
        If Me.cmbRaeume.SelectedIndex > -1 Then
            Return Me.cmbRaeume.SelectedValue()
        Else
            Return ""
        End If
    End Function
#End Region
#Region "Control Handler"
    Private Sub StandortSelector_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        m_IsLoaded = True
        ' Rooms stay disabled until a version is chosen. m_IsLoaded is set first so that the
        ' selection made by SetHID fills the room list.
        Me.cmbRaeume.IsEnabled = False
        FillVersionCombo(m_ds)
        SetHID(m_HidToSelect)
    End Sub

    Private Sub cmbVersion_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbVersion.SelectionChanged
        If m_IsLoaded Then
            ' Clearing the version, for example through btnClear, empties and disables the room
            ' list.
            If Me.cmbVersion.SelectedItem Is Nothing Then
                Me.cmbRaeume.ItemsSource = Nothing
                Me.cmbRaeume.IsEnabled = False
            Else
                FillRoomCombo(m_ds, Me.cmbVersion.SelectedValue().ToString())
                ' Selects the first room of the new version so that ToString returns a value
                ' without a further choice.
                Me.cmbRaeume.SelectedIndex = 0
                Me.cmbRaeume.IsEnabled = True
            End If
        End If
    End Sub

    Private Sub cmbRaeume_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbRaeume.SelectionChanged

    End Sub

    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClear.Click
        Try
            If MsgBox("Wollen Sie die aktuelle Auswahl wirklich entfernen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Auswahl entfernen...") = MsgBoxResult.Yes Then
                ' The room is cleared before the version, so ToString returns an empty string
                ' afterwards.
                Me.cmbRaeume.SelectedIndex = -1
                Me.cmbVersion.SelectedIndex = -1
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVISelector), "Fehler beim Entfernen der aktuellen Auswahl.", ex)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        NonModualDialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        ' Clearing the room means ToString returns an empty string after a cancel.
        Me.cmbRaeume.SelectedIndex = -1
        NonModualDialogResult = False
        Me.Close()
    End Sub
#End Region

End Class
