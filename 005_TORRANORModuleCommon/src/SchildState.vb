''' <summary>
''' Two state codes, None as 10 and Deleted as 20.
''' </summary>
Public Enum SchildState
    None = 10
    Deleted = 20
End Enum
