Imports System.Windows.Controls

Partial Public Class MTRefEditSelectionTree
    Inherits UserControl

End Class
