' Implements an IP subnet calculator dialog part: an address typed into ipAddress becomes an
' IPTool, and FillIPCalc copies its network, broadcast, host range and counts into the form. The
' mask-bits spinner, the mask combo and the class radio buttons each feed a new prefix or a sample
' address back into that same path. The shared m_Fill flag is set while the form is being filled,
' so the change events raised by those writes do not loop back into a recalculation. OK and Cancel
' record DialogResult and raise CloseDialog for the hosting framework.
Imports Microsoft.CAL
Imports ISH

''' <summary>
''' Interaction logic for IPCalculator.xaml
''' </summary>
Public Class IPCalculator
    Implements TORRANOR.Framework.Core.IDialogUIPart

    ''' <summary>
    ''' True only while FillIPCalc writes to the controls; the event handlers check it to ignore
    ''' their own programmatic changes.
    ''' </summary>
    Private m_Fill As Boolean = False
    Private m_Ip As IPTool = Nothing

    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()

        Me.CloseOnOK = True
        ' Checking class A raises its Checked event, so OnNetworkClassChanged loads the class A
        ' sample address and builds the first calculation.
        Me.rbClassA.IsChecked = True

    End Sub

    Friend Sub NewIP()
        Try
            ' A failure while parsing or calculating goes to LogHandler.ShowError rather than out
            ' of the key or click handler.
            m_Ip = New IPTool(Me.ipAddress.Value)
            Me.FillIPCalc()

        Catch ex As Exception
            LogHandler.ShowError(GetType(IPCalculator), ex.Message, ex)
        End Try
    End Sub

    Private Sub FillIPCalc()
        If m_Ip IsNot Nothing AndAlso m_Ip.getIp IsNot Nothing Then
            m_Fill = True
            ' FillMaskBits must run first, because FillNetworkMask builds its combo items from the
            ' spinner's Minimum.
            Me.FillMaskBits()
            Me.FillNetworkMask()
            Dim l_iMaskBits As Integer = m_Ip.getNetworkPrefix()
            If l_iMaskBits >= 8 AndAlso l_iMaskBits <= 30 Then
                ' The combo's first item is the class prefix, so the index is the offset from it;
                ' for example, a class prefix of 16 and a prefix of 24 select index 8.
                l_iMaskBits = l_iMaskBits - m_Ip.getNetworkClassPrefix()
            Else
                ' Index -1 clears the combo selection, and the branch below blanks every result
                ' field.
                l_iMaskBits = -1
            End If

            Me.iudMaskBits.Value = m_Ip.getNetworkPrefix()
            Me.cmbMask.SelectedIndex = l_iMaskBits
            If l_iMaskBits <> -1 Then
                Me.txtNetwork.Text = m_Ip.getNetwork
                Me.txtBroadcast.Text = m_Ip.getBroadCast
                Dim l_arrIPRange() As String = m_Ip.getNetworkIPRange
                Me.txtRange.Text = l_arrIPRange(0) & " - " & l_arrIPRange(1)
                Me.txtHostsPerSubnet.Text = m_Ip.getMaxNetworkHosts
                Me.txtMaxSubnets.Text = m_Ip.getMaxSubNets

                Select Case m_Ip.getNetworkClass
                    Case CalIP.IPClass.ClassA
                        Me.rbClassA.IsChecked = True
                    Case CalIP.IPClass.ClassB
                        Me.rbClassB.IsChecked = True
                    Case CalIP.IPClass.ClassC
                        Me.rbClassC.IsChecked = True
                End Select
                Me.txtVonIP.Text = l_arrIPRange(0)
                Me.txtBisIP.Text = l_arrIPRange(1)

            Else
                Me.txtNetwork.Text = ""
                Me.txtBroadcast.Text = ""
                Me.txtRange.Text = ""
                Me.txtHostsPerSubnet.Text = ""
                Me.txtMaxSubnets.Text = ""
                Me.txtVonIP.Text = ""
                Me.txtBisIP.Text = ""
            End If
        End If
        m_Fill = False
    End Sub

    Private Sub FillMaskBits()
        If m_Ip IsNot Nothing AndAlso m_Ip.getIp IsNot Nothing Then
            ' With a class prefix of -1, the spinner is pinned to 8 and left there.
            If m_Ip.getNetworkClassPrefix = -1 Then
                Me.iudMaskBits.Minimum = 8
                Me.iudMaskBits.Value = 8
                Exit Sub
            Else
                Me.iudMaskBits.Minimum = m_Ip.getNetworkClassPrefix
            End If

        End If
    End Sub

    Private Sub FillNetworkMask()
        If m_Ip IsNot Nothing AndAlso m_Ip.getIp IsNot Nothing Then
            Me.cmbMask.Items.Clear()
            Dim l_MaskOffset As Integer = m_Ip.getNetworkClassPrefix
            Dim l_iMin As Nullable(Of Integer) = Me.iudMaskBits.Minimum
            Dim l_iMax As Nullable(Of Integer) = Me.iudMaskBits.Maximum
            ' One mask string is added per prefix from the spinner's Minimum to its Maximum, so
            ' combo index 0 matches Minimum.
            For l_Step As Nullable(Of Integer) = l_iMin To l_iMax Step 1
                Me.cmbMask.Items.Add(m_Ip.getNetworkMaskByPrefix(l_Step.Value))
            Next

        End If
    End Sub

    Private Sub OnNetworkClassChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbClassA.Checked, rbClassB.Checked, rbClassC.Checked
        If m_Fill Then Exit Sub
        Select Case CType(sender, System.Windows.FrameworkElement).Name
            Case Me.rbClassA.Name
                ' Each class button swaps in a fixed sample address of that class and recalculates
                ' from it.
                Me.ipAddress.Value = "10.0.0.1"
            Case Me.rbClassB.Name
                Me.ipAddress.Value = "172.16.0.1"
            Case Me.rbClassC.Name
                Me.ipAddress.Value = "192.168.0.1"

        End Select
        Me.NewIP()
    End Sub

    ''' <summary>
    ''' Despite its name this handles KeyUp, so the form is recalculated after every key release,
    ''' partial addresses included.
    ''' </summary>
    Private Sub ipAddress_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles ipAddress.KeyUp
        Me.NewIP()
    End Sub

    Private Sub iudMaskBits_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles iudMaskBits.ValueChanged
        If m_Ip IsNot Nothing AndAlso m_Ip.getIp IsNot Nothing Then
            If Not m_Fill Then
                ' Only user edits reach this line; spinner changes are ignored when there is no
                ' class prefix or no value.
                If m_Ip.getNetworkClassPrefix <> -1 AndAlso Me.iudMaskBits.Value.HasValue Then
                    m_Ip.setNetworkPrefix(Me.iudMaskBits.Value.Value)
                    Me.FillIPCalc()
                End If

            End If
        End If
    End Sub

    Private Sub cmbMask_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbMask.SelectionChanged
        If m_Ip IsNot Nothing AndAlso m_Ip.getIp IsNot Nothing Then
            If Not m_Fill Then
                If m_Ip.getNetworkClassPrefix <> -1 Then
                    ' Reverses the index mapping of FillIPCalc; for example, index 2 with a class
                    ' prefix of 24 gives prefix 26.
                    Dim l_iMaskBits As Integer = Me.cmbMask.SelectedIndex + m_Ip.getNetworkClassPrefix
                    m_Ip.setNetworkPrefix(l_iMaskBits)
                    Me.FillIPCalc()
                End If
            End If
        End If
    End Sub

#Region " IDialogUIPart Members "

    Public Event CloseDialog(ByVal sender As Object, ByVal e As System.EventArgs) Implements TORRANOR.Framework.Core.IDialogUIPart.CloseDialog

    Public Property CloseOnOK As Boolean Implements TORRANOR.Framework.Core.IDialogUIPart.CloseOnOK

    Public Sub DialogClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements TORRANOR.Framework.Core.IDialogUIPart.DialogClosing

    End Sub

    Public Property DialogResult As System.Nullable(Of Boolean) Implements TORRANOR.Framework.Core.IDialogUIPart.DialogResult

    Public Property ViewModel As Object Implements TORRANOR.Framework.Core.IDialogUIPart.ViewModel

#End Region

#Region " Methods "

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        ' The dialog is not closed here; the handler of CloseDialog reads DialogResult after this
        ' event is raised.
        Me.DialogResult = True
        RaiseEvent CloseDialog(sender, e)
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.DialogResult = False
        RaiseEvent CloseDialog(sender, e)
    End Sub

#End Region

End Class
