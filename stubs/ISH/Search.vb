' Stand-in for the host's search framework (ISH.Search): a plug-in's search provider with its parameters,
' registered in PlugInManager.SearchProviders; the host's search window asks it.
Namespace ISH.Search

    Public Interface ISearchParameter
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        ReadOnly Property ValueType As Type
        Property Value As Object
    End Interface

    Public Class SearchParameter
        Implements ISearchParameter

        Public Sub New(name As String, displayName As String, valueType As Type)
            Me.Name = name
            Me.DisplayName = displayName
            Me.ValueType = valueType
        End Sub

        Public ReadOnly Property Name As String Implements ISearchParameter.Name
        Public ReadOnly Property DisplayName As String Implements ISearchParameter.DisplayName
        Public ReadOnly Property ValueType As Type Implements ISearchParameter.ValueType
        Public Property Value As Object Implements ISearchParameter.Value
    End Class

    ''' <summary>The hits of a search: a table of results.</summary>
    Public Interface ISearchResultList
        ReadOnly Property Results As DataTable
    End Interface

    Public MustInherit Class SearchProviderBase
        Protected m_Id As Guid
        Protected m_Name As String
        Protected m_DisplayName As String
        Protected m_Description As String
        Protected m_Parameters As List(Of ISearchParameter)

        Public ReadOnly Property Id As Guid
            Get
                Return m_Id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return m_DisplayName
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return m_Description
            End Get
        End Property

        Public ReadOnly Property Parameters As List(Of ISearchParameter)
            Get
                Return m_Parameters
            End Get
        End Property

        Public MustOverride Function Search(parameter As List(Of ISearchParameter)) As ISearchResultList
    End Class

End Namespace
