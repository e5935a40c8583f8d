' User control that resolves MGDJumpToListViewModel from the Unity container in its constructor
' and binds it as its own DataContext.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core
Imports ISHUtil
Imports ISHUtil.ISHModule
Imports ISH.XMLStructure

Partial Public Class MGDJumpToList
    Inherits UserControl

    Private m_ViewModel As TORRANOR.Framework.Core.ViewModelBase


    Public Sub New(ByVal container As IUnityContainer)
        InitializeComponent()
        m_ViewModel = container.Resolve(Of MGDJumpToListViewModel)()
        Me.DataContext = m_ViewModel

    End Sub
End Class
