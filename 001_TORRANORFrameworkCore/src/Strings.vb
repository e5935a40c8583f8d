''' <summary>
''' Label texts that XAML binds to as a resource.
''' </summary>
Public Class Strings

    Public ReadOnly Property labelReferenceFilter As String
        Get
            Return "Referenz"
        End Get
    End Property

    Public ReadOnly Property labelDefinitionFilter As String
        Get
            Return "Definition"
        End Get
    End Property

End Class
