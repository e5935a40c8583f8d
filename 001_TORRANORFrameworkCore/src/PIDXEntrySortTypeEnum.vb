''' <summary>
''' Sort modes stored as Short, spaced in steps of ten.
''' </summary>
Public Enum PIDXEntrySortTypeEnum As Short
    HID = 10
    NAME = 20
    SQLEXPRESSION = 30
    SORTVALUE = 40
End Enum
