' A dialog that builds a grave ID from a chosen Liegenschaft, a Bereich number and a Grab number,
' in the form LLLLLL-BBB-003-GGG. Changing the Liegenschaft or the Bereich asks DBLayer for the
' next grave number and puts it in udGrab. That change in turn checks whether the full ID is free
' and turns OK on or off. On OK the ID is stored in RKVID for the caller to read.
Imports System.Windows
Imports ISH.XMLStructure
Imports ISH.BLL
Imports Microsoft.Windows.Controls

Public Class RKVIDSelect

    Private _RKVID As String
    Public Property RKVID() As String
        Get
            Return _RKVID
        End Get
        Set(ByVal value As String)
            _RKVID = value
        End Set
    End Property

    Private m_ds As ISHDataSource

    Public Sub New(ByVal ds As ISHDataSource)

        InitializeComponent()

        m_ds = ds

        'first load Liegenschaft IDs
        cmbLieg.ItemsSource = (FMLiegenschaftsLayer.GetAlleLiegenschaften(ds, "LIEGID")).DefaultView
        ' This fires udBereich_ValueChanged, but with no Liegenschaft selected yet the lookup is
        ' skipped.
        udBereich.Value = udBereich.Minimum

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Me.DialogResult = True

        ' Each part is padded with leading zeros to a fixed width, keeping its rightmost digits.
        ' LIEGID 42, Bereich 7 and Grab 15 give "000042-007-003-015".
        RKVID = Right("000000" & cmbLieg.SelectedValue, 6) & "-" & Right("000" & udBereich.Value, 3) & "-003-" & Right("000" & udGrab.Value, 3)

        Me.Close()

    End Sub

    Private Sub cmbLieg_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbLieg.SelectionChanged

        Call CheckNextGrabID()

    End Sub

    Private Sub udBereich_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles udBereich.ValueChanged

        Call CheckNextGrabID()

    End Sub
    Private Sub CheckNextGrabID()
        If cmbLieg.SelectedValue <> String.Empty Then
            If udBereich.Value.HasValue Then
                ' Setting udGrab raises udGrab_ValueChanged, which runs CheckGrab for the
                ' suggested number.
                udGrab.Value = DBLayer.SelectNextGraveID(m_ds, Right("000000" & cmbLieg.SelectedValue, 6), Right("000" & udBereich.Value, 3))
            End If
        End If
    End Sub
    Private Sub udGrab_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles udGrab.ValueChanged

        Call CheckGrab()

    End Sub
    Private Sub CheckGrab()

        ' OK is enabled only when a Liegenschaft is selected and the composed ID is reported free.
        If cmbLieg.SelectedIndex <> -1 Then
            If DBLayer.IsGraveIDFree(m_ds, Right("000000" & cmbLieg.SelectedValue, 6) & "-" & Right("000" & udBereich.Value, 3) & "-003-" & Right("000" & udGrab.Value, 3)) = True Then
                btnOK.IsEnabled = True
            Else
                btnOK.IsEnabled = False
            End If
        Else
            btnOK.IsEnabled = False
        End If

    End Sub

End Class
