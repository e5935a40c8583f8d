' Stand-in for the host's web, ticket and project layers (ISH.BLL.FMWebLayer, FMTicketLayer, FMProjektLayer) and its
' enum helper (ISH.BLL.IshEnum): plain SQL on the host tables of stubs/ISH/Schema/ISH.sql.
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class FMWebLayer

        ''' <summary>The address of the host's web viewer (host setting RKVVIEWWEB_URL), or the empty string.</summary>
        Public Shared Function GetRKVViewWebURL(ds As ISHDataSource) As String
            Dim url = ds.GetValue("SELECT VALUE FROM T_FM_SETTINGS WHERE NAME='RKVVIEWWEB_URL'")
            Return If(FMCommon.IsSomething(url), url.ToString, String.Empty)
        End Function

        ''' <summary>A room's location: property, building and room name.</summary>
        Public Shared Function GetStandortForRaumID(ds As ISHDataSource, rkvId As String) As String
            If String.IsNullOrEmpty(rkvId) OrElse rkvId.Length < 10 Then Return String.Empty
            Return String.Join(" / ", {FMLiegenschaftsLayer.GetLiegDaten(ds, rkvId.Substring(0, 6), False, False), FMObjektLayer.GetObjektDaten(ds, rkvId.Substring(0, 10), False),
                                       FMRKVLayer.GetRoomName(ds, rkvId, True, "")}.Where(Function(p) p <> ""))
        End Function

    End Class

    Public Class FMTicketLayer

        ''' <summary>Sets the status of the element's tickets of that type.</summary>
        Public Shared Sub UpdateTicketStatus(ds As ISHDataSource, ticketType As String, hid As String, status As String)
            ds.ExcecuteNonQuery("UPDATE T_TICKET SET STATUS=@status WHERE lower(TICKETTYPE)=lower(@type) AND HID=@hid", ds.GetNewParameter("@status", status),
                                ds.GetNewParameter("@type", ticketType), ds.GetNewParameter("@hid", hid))
        End Sub

    End Class

    Public Class FMProjektLayer

        ''' <summary>The projects to filter a milestone matrix by (ID, NAME).</summary>
        Public Shared Function GetProjektMatrixFilter(ds As ISHDataSource, onlyActive As Boolean) As DataTable
            Return ds.RunQuery("SELECT ID, NAME FROM T_PROJEKT WHERE @active = 0 OR AKTIV = 1 ORDER BY NAME", ds.GetNewParameter("@active", onlyActive))
        End Function

        ''' <summary>The milestones of a project (ID, NAME).</summary>
        Public Shared Function GetMileStonesForMatrix(ds As ISHDataSource, projektId As Integer, onlyOpen As Boolean) As DataTable
            Return ds.RunQuery("SELECT ID, NAME FROM T_PROJEKT_MEILENSTEIN WHERE PROJEKT_ID=@id AND (@open = 0 OR ERLEDIGT = 0) ORDER BY SORT", ds.GetNewParameter("@id", projektId), ds.GetNewParameter("@open", onlyOpen))
        End Function

    End Class

    Public Class IshEnum

        ''' <summary>The value's Description attribute, or its name.</summary>
        Public Shared Function GetEnumDescription(value As [Enum]) As String
            Dim field = value.GetType.GetField(value.ToString)
            Dim description = CType(If(field Is Nothing, Nothing, Attribute.GetCustomAttribute(field, GetType(ComponentModel.DescriptionAttribute))), ComponentModel.DescriptionAttribute)
            Return If(description Is Nothing, value.ToString, description.Description)
        End Function

    End Class

End Namespace
