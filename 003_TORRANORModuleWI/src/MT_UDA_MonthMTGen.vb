''' <summary>
''' Empty class with no members or behavior of its own.
''' </summary>
Public Class MT_UDA_MonthMTGen

End Class
