' How an item is shown: not at all, as an image or by a template.
Namespace Domain.CPS
    Public Enum VisualType
        None = 0
        Image = 1
        Template = 2
    End Enum
End Namespace
