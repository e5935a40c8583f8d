''' <summary>
''' Code-behind class for its XAML view; it adds no members.
''' </summary>
Public Class ucAuftragTemplateAssignView

End Class
