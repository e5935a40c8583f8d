Imports Microsoft.Practices.Unity

Partial Public Class MGDMain
    Inherits System.Windows.Controls.UserControl

    Private m_ViewModel As MGDMainViewModel

    ''' <summary>
    ''' Instantiates a new instance of this UserControl
    ''' </summary>
    Public Sub New(container As Unity.IUnityContainer)
        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.m_ViewModel = container.Resolve(Of MGDMainViewModel)()
        ' Elements in the layout inherit this DataContext, so their bindings resolve against the
        ' view model the container supplied.
        Me.DataContext = Me.m_ViewModel
    End Sub

End Class
