''' <summary>
''' The first value is 1, so the default 0 is not a defined assignment type.
''' </summary>
Public Enum SecAssignEnum
    User_Group = 1
    Command_Group = 2

    Appspace_Group = 3
    Type_Appspace = 4

    ''' <summary>
    ''' Values 6 to 11 each authorize by a column of a specific table, as described below.
    ''' </summary>
    TypeGroup_Appspace = 5  ' Alle Newsletter-Admins dürfen MT, WI, ... editieren


    ''' <summary>
    ''' Autorisierung über die Property Assign_Type der Tabelle [Assign]
    ''' </summary>
    AssignType_Appspace = 6

    ''' <summary>
    ''' Autorisierung über die Property Template_UID der Tabelle [Template]
    ''' </summary>
    TemplateUid_Appspace = 7

    ''' <summary>
    ''' Autorisierung über die Property WorkInstructionMTTemplate_Type_UID der Tabelle [WorkInstructionMTTemplate]
    ''' </summary>
    WI_MTType_Appspace = 8

    ''' <summary>
    ''' Autorisierung über die Property WorkInstructionMTTemplate_MT_UID der Tabelle [WorkInstructionMTTemplate]
    ''' </summary>
    WI_MTDef_Appspace = 9

    ''' <summary>
    ''' Autorisierung über die Property Item_UID der Tabelle [Item]
    ''' </summary>
    ItemUid_Appspace = 10

    ''' <summary>
    ''' Autorisierung der Personen, die ein Objekt mit einer bestimmten Symbolischen Repräsentation anlegen dürfen
    ''' </summary>
    SymbRepresentation_Appspace = 11

End Enum
