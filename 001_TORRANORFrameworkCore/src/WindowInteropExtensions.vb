Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Interop

''' <summary>
''' Shows a WPF window modally over a window of the host program, given by its handle.
''' </summary>
Public Module WindowInteropExtensions

    <Extension()>
    Public Function ShowDialog(window As Window, ownerHandle As IntPtr) As Boolean?
        Dim helper As New WindowInteropHelper(window)
        helper.Owner = ownerHandle
        If TypeOf window Is FDialog Then Return DirectCast(window, FDialog).ShowDialog()
        Return window.ShowDialog()
    End Function

End Module
