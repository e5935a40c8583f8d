' Stand-in for Markup.Core: the data layer of the host's markup module, over its header and layer
' tables (Schema/Markup.sql).
Imports ISH.XMLStructure

Namespace Markup.Core

    Public NotInheritable Class DBLayer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The UID of the header that a markup layer belongs to, as text; empty when the layer is
        ''' unknown.
        ''' </summary>
        Public Shared Function SelectHeaderUidByLayerUid(ByVal ds As ISHDataSource, ByVal layerUid As Guid) As String
            Dim uid = ds.GetValue("SELECT HEADER_UID FROM dbo.MARKUP_LAYER WHERE UID = @uid", ds.GetNewParameter("uid", layerUid))
            Return If(uid Is Nothing OrElse IsDBNull(uid), String.Empty, uid.ToString)
        End Function

        Public Shared Function SelectHeader(ByVal ds As ISHDataSource, ByVal uid As Guid) As DataTable
            Return ds.RunQuery("SELECT * FROM dbo.MARKUP_HEADER WHERE UID = @uid", ds.GetNewParameter("uid", uid))
        End Function

        ''' <summary>
        ''' The headers of a drawing with the given description whose state is like the pattern
        ''' (% for any).
        ''' </summary>
        Public Shared Function SelectHeader(ByVal ds As ISHDataSource, ByVal dwfName As String, ByVal state As String, ByVal description As String) As DataTable
            Return ds.RunQuery("SELECT * FROM dbo.MARKUP_HEADER WHERE DWF_NAME = @dwf AND STATE LIKE @state AND DESCRIPTION = @description",
                               ds.GetNewParameter("dwf", dwfName), ds.GetNewParameter("state", state), ds.GetNewParameter("description", description))
        End Function

        ''' <summary>
        ''' Writes the header of a new markup over the drawing of that DWF file; its state stays
        ''' empty until the caller sets it.
        ''' </summary>
        Friend Shared Sub InsertHeader(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal dwfName As String, ByVal description As String)
            ds.ExcecuteNonQuery("INSERT INTO dbo.MARKUP_HEADER (UID, DWF_NAME, DESCRIPTION) VALUES (@uid, @dwf, @description)",
                                ds.GetNewParameter("uid", uid), ds.GetNewParameter("dwf", dwfName), ds.GetNewParameter("description", description))
        End Sub

        Friend Shared Sub InsertLayer(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal headerUid As Guid)
            ds.ExcecuteNonQuery("INSERT INTO dbo.MARKUP_LAYER (UID, HEADER_UID) VALUES (@uid, @header)",
                                ds.GetNewParameter("uid", uid), ds.GetNewParameter("header", headerUid))
        End Sub

        Public Shared Sub UpdateHeaderState(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal state As String, ByVal userId As Integer)
            ds.ExcecuteNonQuery("UPDATE dbo.MARKUP_HEADER SET STATE = @state, CHUID = @user WHERE UID = @uid",
                                ds.GetNewParameter("state", state), ds.GetNewParameter("user", userId), ds.GetNewParameter("uid", uid))
        End Sub

    End Class

End Namespace
