' Numeric kinds of CPS items: element, interface, connection point, medium.
Namespace Domain.CPS
    Public Enum ElementType
        Element = 0
        [Interface] = 1
        Connectionpoint = 2
        Medium = 3
    End Enum
End Namespace
