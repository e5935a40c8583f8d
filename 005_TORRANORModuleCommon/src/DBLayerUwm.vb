' Static data-access helpers for a catalog of items and the link table OT_UWM_DEF_TO_OBJECTTYPE,
' which ties a catalog and item pair to an object type GUID. SelectUwmRegCatalogItems lists one
' catalog's items with their upper and lower group names and a count of linked object types. Add,
' Remove and Exists each write or test one link row. The SelectedAssigned functions return raw
' link rows filtered by catalog, item, object type, or catalog and type together. No state is kept
' between calls; each one takes the data source and runs one parameterised statement.
Imports System.Data.Common

Public Class DBLayerUwm
    Public Shared Function SelectUwmRegCatalogItems(ByVal ds As ISH.XMLStructure.ISHDataSource, catalogId As Integer) As DataTable
        Dim sql As String = "select items.autoid,ogroups.Name as OGroup,ugroups.Name as UGroup,items.Nr,items.Paragraph,items.RelevanteVerpflichtung,defcnt.AssignCount " & vbNewLine
        sql += "from T_UMW_ITEMS as items" & vbNewLine
        ' These inner joins drop any item whose CatalogOID has no group row with BerID 110 or
        ' whose CatalogUID has no group row with BerID 120.
        sql += "inner join T_UMW_GRUPPEN as ogroups on items.CatalogOID=ogroups.AutoID and ogroups.BerID = 110 " & vbNewLine
        sql += "inner join T_UMW_GRUPPEN as ugroups on items.CatalogUID=ugroups.AutoID and ugroups.BerID = 120" & vbNewLine
        ' Counts link rows per catalog and item pair. Because of the left join, an item with no
        ' links gets a null AssignCount, not 0.
        sql += "left join (select catalogid,itemid, count(catalogid) as AssignCount from ish_torranor.OT_UWM_DEF_TO_OBJECTTYPE group by CatalogId,ItemId ) as defcnt " & vbNewLine
        sql += "  on items.CatalogID=defcnt.CatalogId and items.AutoID = defcnt.ItemId" & vbNewLine
        ' Only items with BerID 130 and a null status in the requested catalog are listed.
        sql += "where items.BerID=130 and items.catalogid=@catalogid and items.status is null" & vbNewLine
        ' Item Sortierung is converted to int so that "2" sorts before "10". Any non-numeric value
        ' makes the whole query fail.
        sql += "order by ogroups.Sortierung,ugroups.Sortierung,convert(int,items.Sortierung)" & vbNewLine
        Return ds.RunQuery(sql, ds.GetNewParameter("@catalogid", catalogId))
    End Function

    Public Shared Sub AddItemToTypeAssign(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal catalogId As Integer, ByVal itemId As Integer, ByVal objectTypeId As Guid)
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@catalogid", catalogId))
        params.Add(ds.GetNewParameter("@itemid", itemId))
        params.Add(ds.GetNewParameter("@objtypeid", objectTypeId))
        ' The three parameters identify one link row. The same catalog, item and type triple is
        ' used to delete it below and to test it in ExistsItemToTypeAssign.
        ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_UWM_DEF_TO_OBJECTTYPE (CatalogId,ItemId,ObjectTypeId) VALUES (@catalogId,@itemId,@objtypeid)", params.ToArray)
    End Sub

    Public Shared Sub RemoveItemToTypeAssign(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal catalogId As Integer, ByVal itemId As Integer, ByVal objectTypeId As Guid)
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@catalogid", catalogId))
        params.Add(ds.GetNewParameter("@itemid", itemId))
        params.Add(ds.GetNewParameter("@objtypeid", objectTypeId))
        ds.ExcecuteNonQuery("DELETE FROM ISH_TORRANOR.OT_UWM_DEF_TO_OBJECTTYPE WHERE CatalogId=@catalogId AND ItemId=@itemId AND ObjectTypeId=@objtypeid", params.ToArray)
    End Sub

    Public Shared Function ExistsItemToTypeAssign(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal catalogId As Integer, ByVal itemId As Integer, ByVal objectTypeId As Guid) As Boolean
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@catalogid", catalogId))
        params.Add(ds.GetNewParameter("@itemid", itemId))
        params.Add(ds.GetNewParameter("@objtypeid", objectTypeId))
        ' The scalar Count(*) is cast to Integer, so any count of 1 or more yields True.
        Dim cnt As Integer = CType(ds.GetValue("SELECT Count(*) FROM ISH_TORRANOR.OT_UWM_DEF_TO_OBJECTTYPE WHERE CatalogId=@catalogId AND ItemId=@itemId AND ObjectTypeId=@objtypeid", params.ToArray), Integer)
        Return (cnt > 0)
    End Function

    Public Shared Function SelectedAssignedItemsByCatalog(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal catalogId As Integer) As DataTable
        Return ds.RunQuery("SELECT * FROM ISH_TORRANOR.OT_UWM_DEF_TO_OBJECTTYPE WHERE CatalogId=@catalogId", ds.GetNewParameter("@catalogid", catalogId))
    End Function

    Public Shared Function SelectedAssignedItemsByItemDef(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal itemDefId As Integer) As DataTable
        Return ds.RunQuery("SELECT * FROM ISH_TORRANOR.OT_UWM_DEF_TO_OBJECTTYPE WHERE itemid=@itemid", ds.GetNewParameter("@itemid", itemDefId))
    End Function

    Public Shared Function SelectedAssignedItemsByObjectType(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal objectTypeId As Guid) As DataTable
        Return ds.RunQuery("SELECT * FROM ISH_TORRANOR.OT_UWM_DEF_TO_OBJECTTYPE WHERE ObjectTypeId=@objtypeid", ds.GetNewParameter("@objtypeid", objectTypeId))
    End Function

    Public Shared Function SelectedAssignedItems(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal catalogId As Integer, ByVal objectTypeId As Guid) As DataTable
        ' Filters on catalog and object type together, unlike the single-key selects above.
        Return ds.RunQuery("SELECT * FROM ISH_TORRANOR.OT_UWM_DEF_TO_OBJECTTYPE WHERE CatalogId=@catalogId AND ObjectTypeId=@objtypeid", ds.GetNewParameter("@objtypeid", objectTypeId), ds.GetNewParameter("@catalogid", catalogId))
    End Function

End Class
