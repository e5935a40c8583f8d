Imports ISH
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument

''' <summary>
''' Sammelt die Daten der Elemente einer Anwendung, die den Objekten einer Zeichnung zugewiesen
''' sind: je RKV-Id die Eigenschaftsfelder der zugewiesenen Elemente. TORRANORGlobalDataProvider
''' publiziert sie.
''' </summary>
Public Class TORRANORDataProvider

    Private m_PluginManager As PlugInManager
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace

    Public Sub New(pm As PlugInManager, ds As ISHDataSource, appSpace As ApplicationSpace)
        m_PluginManager = pm
        m_ds = ds
        m_AppSpace = appSpace
    End Sub

    ''' <summary>
    ''' Adds the property fields of every element assigned to a drawing object of the document to
    ''' data, keyed by the object's RKV id, and returns data.
    ''' </summary>
    Public Function GetAllData(ds As ISHDataSource, doc As XMLDoc, data As Dictionary(Of String, Dictionary(Of String, PropertyValue))) As Dictionary(Of String, Dictionary(Of String, PropertyValue))
        If doc Is Nothing Then Return data
        Dim rkvIds As New HashSet(Of String)
        For Each go As ISH2DEngine.ISHGraphObjects.ISHGBase In doc.GraphDoc.GraphObjects
            If go.RKVId <> String.Empty Then rkvIds.Add(go.RKVId)
        Next
        If rkvIds.Count = 0 Then Return data

        Dim elements As DataSet = DataElements.SelectAssignedElementsData(ds, m_AppSpace, rkvIds.ToArray, False)
        If elements Is Nothing Then Return data
        For Each table As DataTable In elements.Tables
            For Each row As DataRow In table.Rows
                Dim typeId As Guid = CType(row("TYPE_UID"), Guid)
                If Not m_AppSpace.ObjectTypes.ContainsKey(typeId) OrElse m_AppSpace.ObjectTypes(typeId).Properties Is Nothing Then Continue For
                Dim rkvId As String = row("ASSIGNED_RKVID").ToString
                If Not data.ContainsKey(rkvId) Then data.Add(rkvId, New Dictionary(Of String, PropertyValue))
                For Each field In m_AppSpace.ObjectTypes(typeId).Properties.Values
                    If table.Columns.Contains(field.Name) Then
                        data(rkvId)(field.Name) = New PropertyValue(field.Name, row(field.Name), field.DisplayName, m_AppSpace.Name, field.Category, field.Type)
                    End If
                Next
            Next
        Next
        Return data
    End Function

End Class
