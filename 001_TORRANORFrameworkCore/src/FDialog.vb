Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Fenster, das einen UI-Part als Dialog zeigt. A part that implements IDialogUIPart closes the
''' window through its CloseDialog event, and its DialogResult becomes the window's.
''' </summary>
Public Class FDialog
    Inherits Window
    Implements IDisposable

    Private m_UIPart As Object
    Private m_IsModal As Boolean

    ''' <summary>
    ''' Resolves the part from the container and shows it in a new dialog.
    ''' </summary>
    Public Shared Function CreateDialog(Of TPart)(title As String, container As IUnityContainer, Optional resizable As Boolean = True) As FDialog
        Return New FDialog(title, container.Resolve(Of TPart)(), resizable)
    End Function

    ''' <summary>
    ''' As CreateDialog(Of TPart), and hands the part a view model resolved from the container; a
    ''' ViewModelBase gets the part as its View.
    ''' </summary>
    Public Shared Function CreateDialog(Of TPart, TViewModel)(title As String, container As IUnityContainer, Optional resizable As Boolean = True) As FDialog
        Dim dialog As FDialog = CreateDialog(Of TPart)(title, container, resizable)
        Dim viewModel As Object = container.Resolve(Of TViewModel)()
        CType(dialog.UIPart, IViewController).ViewModel = viewModel
        If TypeOf viewModel Is ViewModelBase Then CType(viewModel, ViewModelBase).View = dialog.UIPart
        Return dialog
    End Function

    Public Sub New(title As String, uiPart As Object, resizable As Boolean)
        m_UIPart = uiPart
        Me.Title = title
        Me.Content = uiPart
        Me.SizeToContent = SizeToContent.WidthAndHeight
        Me.WindowStartupLocation = WindowStartupLocation.CenterScreen
        Me.ResizeMode = If(resizable, ResizeMode.CanResize, ResizeMode.NoResize)
        Dim dialogPart = TryCast(uiPart, IDialogUIPart)
        If dialogPart IsNot Nothing Then
            AddHandler dialogPart.CloseDialog, AddressOf OnCloseDialog
            AddHandler Me.Closing, AddressOf dialogPart.DialogClosing
        End If
    End Sub

    ''' <summary>
    ''' The part shown in the dialog.
    ''' </summary>
    Public ReadOnly Property UIPart As Object
        Get
            Return m_UIPart
        End Get
    End Property

    ''' <summary>Shows the dialog modeless, owned by the window of the handle (e.g. the host's main window).</summary>
    Public Overloads Sub Show(owner As IntPtr)
        Dim helper As New System.Windows.Interop.WindowInteropHelper(Me) With {.Owner = owner}
        Show()
    End Sub

    Public Shadows Function ShowDialog() As Boolean?
        m_IsModal = True
        Return MyBase.ShowDialog()
    End Function

    ''' <summary>
    ''' A modal dialog returns the part's result from ShowDialog; a modeless one just closes.
    ''' </summary>
    Private Sub OnCloseDialog(sender As Object, e As EventArgs)
        If m_IsModal Then
            Me.DialogResult = If(CType(m_UIPart, IDialogUIPart).DialogResult, False)
        Else
            Close()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim dialogPart = TryCast(m_UIPart, IDialogUIPart)
        If dialogPart IsNot Nothing Then
            RemoveHandler dialogPart.CloseDialog, AddressOf OnCloseDialog
        End If
    End Sub

End Class
