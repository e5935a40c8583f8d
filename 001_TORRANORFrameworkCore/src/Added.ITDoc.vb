Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Interop

''' <summary>
''' Places a WPF window over a window of the host program, given by its handle, and gives it the focus.
''' </summary>
Public Module WindowOwnerExtensions

    <Extension()>
    Public Sub SetOwnerWindowAndFocus(window As Window, ownerHandle As IntPtr)
        Dim helper As New WindowInteropHelper(window)
        helper.Owner = ownerHandle
        window.Focus()
    End Sub

End Module
