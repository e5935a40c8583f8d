''' <summary>
''' Lookup type codes grouped in tens: single, multi, learning lookups and link.
''' </summary>
Public Enum LookupTypeIdEnum
    SingleLookTemplate = 10
    SingleLookReadOnlyTemplate = 11
    MultiLookTemplate = 20
    MultiLookReadOnlyTemplate = 21
    SingleLearnLookTemplate = 30
    MultiLearnLookTemplate = 31
    Link = 40
End Enum
