' Lists the reserved TÜV numbers for one HID and lets the user pick one. The constructor stores
' the data source and HID, then loads the list, so the query always sees both values. OK closes
' the dialog with DialogResult True only when a row is selected. The caller reads
' SelectedTuevNumber after ShowDialog returns.
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ServiceEngine.XMLStructure

Imports ISH.XMLStructure
Imports ISH.LogHandler

Partial Public Class MGDSelectTuevNumbers

    Private m_ds As ISH.XMLStructure.ISHDataSource
    Private m_HID As String

    Property HID As String
        Get
            Return m_HID
        End Get
        Set(value As String)
            m_HID = value
        End Set
    End Property

    ReadOnly Property SelectedTuevNumber As String
        Get
            ' An empty string means "nothing selected", and btnOK_Click tests for exactly this
            ' value.
            Dim result As String = ""
            If Me.dgView.SelectedItem IsNot Nothing Then
                result = Me.dgView.SelectedItem("TUV_ID").ToString
            End If
            Return result
        End Get
    End Property

    Public Property TuevNumbers As DataView

    Public Sub New(ds As ISH.XMLStructure.ISHDataSource, hid As String)
        InitializeComponent()
        m_HID = hid
        m_ds = ds
        ' Runs last because LoadTuevNumbers reads m_ds and m_HID.
        LoadTuevNumbers()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If SelectedTuevNumber = "" Then
            MsgBox("Es wurde keine TÜV ID ausgewählt.", MsgBoxStyle.Information)
            Return
        End If
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub LoadTuevNumbers()
        Try
            Me.TuevNumbers = DBLayerMGD.SelectReservedTuevNumbers(m_ds, False, m_HID).DefaultView
            dgView.ItemsSource = Me.TuevNumbers
            ' The grid and the filter control get the same DataView instance.
            dgFilter.DataSource = Me.TuevNumbers
        Catch ex As Exception
            ' On failure the error is reported and the grid keeps no ItemsSource, so OK can never
            ' pass its selection check.
            ShowError(GetType(MGDEditTuevNumbersViewModel), "Fehler beim laden der TÜV-Nummern.", ex)
        End Try
    End Sub

End Class
