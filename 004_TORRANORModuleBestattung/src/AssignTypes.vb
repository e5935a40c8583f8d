''' <summary>
''' Holds the fixed Guid keys that identify each assignment type, which are compared against the XID
''' column of assignment rows.
''' </summary>
Public Class AssignTypes
  Public Shared Kunde As Guid = Guid.Parse("00000000-0000-0000-0009-000000000040")
  Public Shared Interessent As Guid = Guid.Parse("00000000-0000-0000-0009-000000000050")
  Public Shared Bestatteter As Guid = Guid.Parse("00000000-0000-0000-0009-000000000060")
  Public Shared Lieferant As Guid = Guid.Parse("00000000-0000-0000-0009-000000000070")
End Class
