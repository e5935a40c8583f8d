' Defines a person search with six string parameters, but Search returns Nothing for any input.
' The shared Instance property is a settable slot that the constructor does not fill.
Imports ISH.Search.XMLDocument
Imports ISH.XMLStructure.XMLDocument
Imports ISH.XMLStructure
Imports ISH.Search

Public Class BestSearchProvider
   Inherits SearchProviderBase

   Private Shared m_Instance As BestSearchProvider
   Private m_ds As ISHDataSource

   Public Shared Property Instance() As BestSearchProvider
     Get
       Return m_Instance
     End Get
     Set(value As BestSearchProvider)
       m_Instance = value
     End Set
   End Property


   Sub New(ByVal ds As ISHDataSource)
     MyBase.New()
     ' A new Guid is made for each construction, so no two instances share an id.
     Me.m_Id = Guid.NewGuid()
     Me.m_ds = ds
     Me.m_Name = "BestSearchProvider"
     Me.m_DisplayName = "Suche nach Personen"
     Me.m_Description = Me.m_DisplayName

     AddParameters()
   End Sub


   Private Sub AddParameters()
     ' Builds a fresh list on each call, so the parameters are never added twice.
     Me.m_Parameters = New List(Of ISH.Search.ISearchParameter)

     ' PERSON
     Me.m_Parameters.Add(New ISH.Search.SearchParameter("NUMMER", "Nummer", GetType(String)))
     Me.m_Parameters.Add(New ISH.Search.SearchParameter("KATEGORIE", "Kategorie", GetType(String)))
     Me.m_Parameters.Add(New ISH.Search.SearchParameter("BEREICH", "Bereich", GetType(String)))
     Me.m_Parameters.Add(New ISH.Search.SearchParameter("NAME", "Name", GetType(String)))
     Me.m_Parameters.Add(New ISH.Search.SearchParameter("ADRESSE", "Adresse", GetType(String)))
     Me.m_Parameters.Add(New ISH.Search.SearchParameter("KONTAKT", "Kontakt", GetType(String)))

   End Sub


   Public Overrides Function Search(ByVal Parameter As List(Of ISearchParameter)) As ISearchResultList
     Return Nothing
   End Function


 End Class
