' A dialog that hosts a TypeSelectorPanel resolved from the application space's Unity container
' and exposes the ObjectType chosen in its view model. Cancel always closes it with DialogResult
' False; OK closes it only when a type is selected.
Imports System.Windows
Imports TORRANOR.Framework.Core.UIParts
Imports ISH.ISH2DEngine
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity

Partial Public Class ChangeElementType
    Inherits DialogUIPart

    Private m_TypeSelector As TypeSelectorPanel
    Private m_TypeSelectorViewModel As TypeSelectorPanelViewModel

#Region "Properties"
    ''' <summary>
    ''' Returns Nothing when the view model is missing or nothing is selected.
    ''' </summary>
    Public ReadOnly Property SelectedType() As ObjectType
        Get
            If Not m_TypeSelectorViewModel Is Nothing AndAlso Not m_TypeSelectorViewModel.SelectedType Is Nothing Then
                Return m_TypeSelectorViewModel.SelectedType.ObjectType
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region

    Public Sub New(ByVal appSpace As ApplicationSpace)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        m_TypeSelector = appSpace.UnityContainer.Resolve(Of TypeSelectorPanel)()
        ' The panel's DataContext is taken as its view model and is assigned without an explicit
        ' cast.
        m_TypeSelectorViewModel = m_TypeSelector.DataContext
        contentTypeSelector.Content = m_TypeSelector

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        ' With no type selected, OK does nothing and the dialog stays open.
        If Not m_TypeSelectorViewModel Is Nothing AndAlso Not m_TypeSelectorViewModel.SelectedType Is Nothing Then
            Me.DialogResult = True
            RaiseDialogCloseEvent(Me, EventArgs.Empty)
        End If
    End Sub

End Class
