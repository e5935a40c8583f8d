Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Interop

''' <summary>
''' Places a WPF window over a window of the host program, given by its handle.
''' </summary>
Public Module WindowInteropExtensions

    ''' <summary>
    ''' Shows the window modally over the host's window.
    ''' </summary>
    <Extension()>
    Public Function ShowDialog(window As Window, ownerHandle As IntPtr) As Boolean?
        Dim helper As New WindowInteropHelper(window)
        helper.Owner = ownerHandle
        If TypeOf window Is FDialog Then Return DirectCast(window, FDialog).ShowDialog()
        Return window.ShowDialog()
    End Function

    ''' <summary>
    ''' Gives the window the host's window as owner, and the focus.
    ''' </summary>
    <Extension()>
    Public Sub SetOwnerWindowAndFocus(window As Window, ownerHandle As IntPtr)
        Dim helper As New WindowInteropHelper(window)
        helper.Owner = ownerHandle
        window.Focus()
    End Sub

End Module
