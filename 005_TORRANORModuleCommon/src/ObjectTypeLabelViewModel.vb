''' <summary>
''' Holds six string values describing an element, its type, its template and its parent group text.
''' Every value starts as Nothing, and the empty constructor sets none of them. There is no change
''' notification, so a bound view shows only the values set before binding. Each getter returns its
''' value by assigning it to the property name, which is Visual Basic's implicit return variable.
''' </summary>
Public Class ObjectTypeLabelViewModel
    Private _ElementName As String
    Private _TypeId As String
    Private _TypeName As String
    Private _TypeDesc As String
    Private _TemplateName As String
    Private _ParentGroupInfoText As String

    Public Sub New()
    End Sub 'Init

    Public Property ElementName As String
        Get
            ElementName = _ElementName
        End Get
        Set(ByVal value As String)
            _ElementName = value
        End Set
    End Property
    Public Property TypeId As String
        Get
            TypeId = _TypeId
        End Get
        Set(ByVal value As String)
            _TypeId = value
        End Set
    End Property
    Public Property TypeName As String
        Get
            TypeName = _TypeName
        End Get
        Set(ByVal value As String)
            _TypeName = value
        End Set
    End Property
    Public Property TypeDesc As String
        Get
            TypeDesc = _TypeDesc
        End Get
        Set(ByVal value As String)
            _TypeDesc = value
        End Set
    End Property
    Public Property TemplateName As String
        Get
            TemplateName = _TemplateName
        End Get
        Set(ByVal value As String)
            _TemplateName = value
        End Set
    End Property
    Public Property ParentGroupInfoText As String
        Get
            ParentGroupInfoText = _ParentGroupInfoText
        End Get
        Set(ByVal value As String)
            _ParentGroupInfoText = value
        End Set
    End Property
End Class
