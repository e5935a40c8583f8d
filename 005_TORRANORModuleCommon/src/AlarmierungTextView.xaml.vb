''' <summary>
''' Empty code-behind class for a view; it adds no members of its own.
''' </summary>
Public Class AlarmierungTextView

End Class
