''' <summary>
''' Empty code-behind class for a user control; it defines no members.
''' </summary>
Public Class UserControl1

End Class
