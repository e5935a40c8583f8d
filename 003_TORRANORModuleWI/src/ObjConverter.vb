Imports ISH.BLL
Imports ISH.XMLStructure

''' <summary>
''' Turns an Objekt RKV id (its first 10 characters, "Liegenschaft-Objekt") into the Objekt's text
''' from the host.
''' </summary>
Public Class ObjConverter
    Inherits LiegConverter

    Protected Overrides ReadOnly Property IdLength As Integer = 10

    Protected Overrides Function Lookup(ByVal ds As ISHDataSource, ByVal rkvId As String) As String
        Return FMObjektLayer.GetObjektDaten(ds, rkvId, False)
    End Function
End Class
