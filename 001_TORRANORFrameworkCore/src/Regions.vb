''' <summary>
''' Shared region-name strings for the main toolbar, object tree context menu and template tab.
''' </summary>
Public Class Regions
    Public Shared MainToolBar As String = "MainToolBar"
    Public Shared ObjectTreeContextMenu As String = "ObjectTreeContextMenu"
    Public Shared TemplateObjectTreeTabControl As String = "TemplateObjectTreeTabControl"

End Class
