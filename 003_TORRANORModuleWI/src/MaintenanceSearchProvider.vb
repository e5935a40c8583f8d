Imports ISH.Search
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI

''' <summary>
''' Offers the host's search the open maintenances of the user's app spaces
''' (DBLayerWI.SelectMaintainSearchProviderList), found by element key, element name or
''' maintenance name. WIModule creates it once and registers it with the plug-in manager.
''' </summary>
Public Class MaintenanceSearchProvider
    Inherits SearchProviderBase

    Private Shared m_Instance As MaintenanceSearchProvider
    Private m_ds As ISHDataSource

    ''' <summary>
    ''' Column of the maintenance list that each search parameter looks in.
    ''' </summary>
    Private Shared ReadOnly m_Columns As New Dictionary(Of String, String) From {
        {"HID", "PIDX_HID"}, {"ELEMENT", "PIDX_NAME"}, {"WARTUNG", "NAME"}}

    Public Shared Property Instance() As MaintenanceSearchProvider
        Get
            Return m_Instance
        End Get
        Set(ByVal value As MaintenanceSearchProvider)
            m_Instance = value
        End Set
    End Property

    Public Sub New(ByVal ds As ISHDataSource)
        MyBase.New()
        m_Id = Guid.NewGuid()
        m_ds = ds
        m_Name = "MaintenanceSearchProvider"
        m_DisplayName = "Suche nach offenen Wartungen"
        m_Description = m_DisplayName

        m_Parameters = New List(Of ISearchParameter)
        m_Parameters.Add(New SearchParameter("HID", "Schlüssel", GetType(String)))
        m_Parameters.Add(New SearchParameter("ELEMENT", "Element", GetType(String)))
        m_Parameters.Add(New SearchParameter("WARTUNG", "Wartung", GetType(String)))
    End Sub

    ''' <summary>
    ''' Rows whose columns contain every given parameter value, ignoring case. Parameters without a
    ''' value do not filter.
    ''' </summary>
    Public Overrides Function Search(ByVal Parameter As List(Of ISearchParameter)) As ISearchResultList
        Dim appSpaces = String.Join(",", Infrastructure.AppSpaces.Keys.Select(Function(id) "'" & id.ToString & "'"))
        Dim dt As DataTable = DBLayerWI.SelectMaintainSearchProviderList(m_ds, appSpaces)
        Dim filters = Parameter.Where(Function(p) m_Columns.ContainsKey(p.Name) AndAlso p.Value IsNot Nothing AndAlso p.Value.ToString <> String.Empty).ToList
        Dim result = dt.Clone
        For Each row As DataRow In dt.Rows
            If filters.All(Function(p) row(m_Columns(p.Name)).ToString.IndexOf(p.Value.ToString, StringComparison.OrdinalIgnoreCase) >= 0) Then
                result.ImportRow(row)
            End If
        Next
        Return New MaintenanceSearchResultList(result)
    End Function

    Private Class MaintenanceSearchResultList
        Implements ISearchResultList

        Public Sub New(ByVal results As DataTable)
            Me.Results = results
        End Sub

        Public ReadOnly Property Results As DataTable Implements ISearchResultList.Results
    End Class

End Class
