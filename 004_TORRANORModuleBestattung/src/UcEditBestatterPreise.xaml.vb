' Declares a WPF user control that has no code-behind logic.
Imports System.Windows.Controls

Public Class UcEditBestatterPreise
    Inherits UserControl

End Class
