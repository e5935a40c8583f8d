' Hosts one child control supplied through Unity and shows it as the whole content of this
' UserControl. The constructor receives the named "UIParts" list, the ApplicationSpace and the
' named "ChildControl", and keeps the list and the space in fields.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.Generic
Imports Microsoft.Practices.Unity
Partial Public Class AppSpaceEmptyTemplate
    Inherits UserControl
    Implements IAppSpaceView
    Implements IDisposable
    '*************************************************************************************
    '* MEMBER DECLARATIONS
    '*************************************************************************************
    Private m_UIParts As List(Of UserControl)
    Private m_AppSpace As ApplicationSpace
    Private disposedValue As Boolean

    '*************************************************************************************
    '* C'TOR
    '*************************************************************************************
    Public Sub New(
                  <Dependency("UIParts")> UIParts As List(Of UserControl), AppSpace As ApplicationSpace, <Dependency("ChildControl")> ChildControl As UserControl)
        ' This call is required by the designer.
        InitializeComponent()
        m_UIParts = UIParts
        m_AppSpace = AppSpace
        ' NaN is WPF's Auto size, so the child fills the space this template gets instead of
        ' keeping a fixed width or height from its own XAML.
        ChildControl.Width = Double.NaN
        ChildControl.Height = Double.NaN
        Me.Content = ChildControl
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub AppSpaceTemplate_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Passes True to mark the call as coming from code rather than a finalizer, as the standard
    ''' disposable pattern does.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' This code is added by Visual Basic to correctly implement the disposable pattern.
        Dispose(True)
    End Sub

End Class
