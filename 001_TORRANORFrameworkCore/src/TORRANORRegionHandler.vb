Public Class TORRANORRegionHandler
    ''' <summary>
    ''' GIBT DIE ID DER REGION ZURUECK, DEM ERSTANDEKLARATION ZUFOLGE.
    ''' </summary>
    Public Shared Function GetRegionId(regionName As String) As String
        ' Same split as RegionAddedEventArgs.RegionId: "Main__42" gives "42", a plain name
        ' gives an empty string; the name must not be Nothing.
        If IsCompositeRegion(regionName) Then
            Return regionName.Substring(regionName.IndexOf("__") + 2)
        End If
        Return ""
    End Function

    'PRUEFT, OB ES SICH BEI DER ANGEGEBENEN REGION UM EINE SOGENANNTE
    'composite region HANDELT, DEM ERSTANDEKLARATION ZUFOLGE
    Public Shared Function IsCompositeRegion(regionName As String) As Boolean
        Return regionName.Contains("__")
    End Function

End Class
