' User control whose constructor loads its XAML content and takes a ValidateSampleViewModel
' resolved from the Unity container as its data context.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.DialogModels
Imports Microsoft.Practices.Unity
Imports System.Windows.Controls
Imports ISH.BLL

Public Partial Class ValidateSample
    Inherits UserControl

#Region "Constructor"

    Public Sub New(container As IUnityContainer)
        Me.InitializeComponent()
        Me.DataContext = container.Resolve(Of ValidateSampleViewModel)()
    End Sub

#End Region

End Class
