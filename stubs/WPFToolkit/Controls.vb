' Stand-in for the WPF Toolkit (WPFToolkit, Microsoft.Windows.Controls): the toolkit's date picker
' and data grid, which WPF itself now holds; each stands on the WPF control of the same name.
Namespace Microsoft.Windows.Controls

    Public Class DatePicker
        Inherits System.Windows.Controls.DatePicker
    End Class

    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid
    End Class

    Public Class DataGridTextColumn
        Inherits System.Windows.Controls.DataGridTextColumn
    End Class

End Namespace
