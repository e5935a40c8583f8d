Imports System.Windows.Controls.Primitives
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Presentation
Imports TORRANOR.Framework.Core.PlugInHelper
Imports TORRANOR.Framework.Core.Presentation.ViewModel
Imports TORRANOR.Framework.Core.Presentation.View
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument


''' <summary>
''' Panel whose DataContext is the injected ucCommonPanelViewModel, so every binding in its XAML
''' resolves against that view model rather than against this code-behind.
''' </summary>
Public Class ucCommonPanel

    ''' <summary>
    ''' Zeiger auf die globale Datenstruktur der Anwendung
    ''' </summary>
    Private m_AppSpace As ApplicationSpace
    Private m_container As IUnityContainer

    Private m_bIsValid As Boolean


    Public Sub New(container As IUnityContainer, appSpace As ApplicationSpace, viewModel As ucCommonPanelViewModel)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_AppSpace = appSpace
        m_container = container
        Me.DataContext = viewModel



    End Sub


#Region "Validation"
    Private Sub Save()

    End Sub
#End Region

End Class
