' Dialog part that keeps its container and data source and closes itself through
' RaiseDialogCloseEvent, marking a true result only for OK.
Imports System.Windows
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core

Public Class BaumEdit

    Inherits TORRANOR.Framework.Core.DialogUIPart

    Dim m_Container As IUnityContainer
    Dim m_ds As ISH.XMLStructure.ISHDataSource

    Public Sub New(ByVal Container As IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)

        Me.InitializeComponent()

        m_Container = Container
        m_ds = ds

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)

        ' The result is set before the close event is raised, so anything reading it on close sees
        ' True; Cancel skips this step.
        m_DialogResult = New System.Nullable(Of Boolean)(True)
        RaiseDialogCloseEvent(Me, EventArgs.Empty)

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub
End Class
