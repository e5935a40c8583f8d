''' <summary>
''' DataContext of ucCommonPanel; the panel binds nothing of it yet.
''' </summary>
Public Class ucCommonPanelViewModel
End Class
