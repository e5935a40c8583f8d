''' <summary>
''' Shared slots for the main menu strip and the viewer document context menu.
''' </summary>
Public Class RKVViewExtensionPoints
    Public Shared MainMenu As System.Windows.Forms.MenuStrip
    Public Shared ViewerDocContextMenu As System.Windows.Forms.ContextMenuStrip
End Class
