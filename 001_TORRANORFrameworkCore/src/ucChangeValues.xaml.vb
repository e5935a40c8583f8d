' Dialog window whose content is added by callers, either through AddLayoutRoot or directly on the
' grid exposed by LayoutRootProp. Save sets DialogResult to True and Cancel sets it to False,
' which closes a window opened with ShowDialog.
Imports System.Windows
Imports Microsoft.Practices.Unity
Imports ISH.BLL
Imports ISH.Constants
Imports System.Windows.Controls
Imports System.ComponentModel


Partial Public Class ucChangeValues

    Inherits  Window

#Region "Constructor"
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub
#End Region


#Region "Properties"

    Public ReadOnly Property LayoutRootProp As Grid
        Get
            Return LayoutRoot
        End Get
    End Property
#End Region

#Region "Control Handler"


    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        DialogResult = True
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        DialogResult = False
    End Sub

#End Region


#Region "Public Methods"
    ''' <summary>
    ''' The child is appended after any existing children of LayoutRoot.
    ''' </summary>
    Public Sub AddLayoutRoot(ByVal child As Object)
        Me.LayoutRoot.Children.Add(child)
    End Sub
#End Region
End Class
