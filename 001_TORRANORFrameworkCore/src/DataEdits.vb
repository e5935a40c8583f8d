''' <summary>
''' Keeps the TYPE_EDITS table through shared methods that list, insert, update and delete edit
''' rows, each taking the data source to use. Insert returns the new EDIT_UID, and delete also
''' clears that key from TYPES so no type keeps pointing at a removed edit.
''' </summary>
Public Class DataEdits
		Inherits Data
#Region "TypeEdit"
	Public Shared Function SelectTypeEdits(ByVal ds As ISH.XMLStructure.ISHDataSource) As System.Data.DataTable

		Return ds.RunQuery("SELECT * FROM ISH_TORRANOR.TYPE_EDITS ORDER BY NAME")
	End Function

	''' <summary>
	''' name is typed Object, so DBNull.Value can be passed in place of a string; TYPE_UID, USER_ID
	''' and GROUP_ID are not changed.
	''' </summary>
	Public Shared Sub UpdateTypeEdit(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal editUid As Guid, ByVal content As String, ByVal name As Object)
		Dim params As New System.Collections.Generic.List(Of System.Data.Common.DbParameter)

		params.Add(ds.GetNewParameter("content", content))
		params.Add(ds.GetNewParameter("edit_uid", editUid))
		params.Add(ds.GetNewParameter("name", name))

		ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.TYPE_EDITS Set Content=@content, NAME=@name WHERE EDIT_UID=@edit_uid", params.ToArray)
	End Sub

	''' <summary>
	''' Passes Nothing for type, user and group, so all three columns are stored as NULL.
	''' </summary>
	Public Shared Function InsertTypeEdit(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal name As String, ByVal content As String) As Guid
		Return InsertTypeEdit(ds, name, content, Nothing, Nothing, Nothing)
	End Function

	''' <summary>
	''' A Nullable without a value is sent as DBNull.Value, the ADO.NET way of writing SQL NULL; the
	''' EDIT_UID is created here and returned to the caller.
	''' </summary>
	Public Shared Function InsertTypeEdit(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal name As String, ByVal content As String, ByVal typeUid As Guid?, ByVal userId As Integer?, ByVal groupId As Integer?) As Guid
		Dim id As Guid = Guid.NewGuid
		Dim params As New System.Collections.Generic.List(Of System.Data.Common.DbParameter)
		params.Add(ds.GetNewParameter("@name", name))
		params.Add(ds.GetNewParameter("@edituid", id))
		params.Add(ds.GetNewParameter("@content", content))
		params.Add(ds.GetNewParameter("@typeuid", If(typeUid.HasValue, CType(typeUid.Value, Object), System.DBNull.Value)))
		params.Add(ds.GetNewParameter("@userid", If(userId.HasValue, CType(userId.Value, Object), System.DBNull.Value)))
		params.Add(ds.GetNewParameter("@groupid", If(groupId.HasValue, CType(groupId.Value, Object), System.DBNull.Value)))
		ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPE_EDITS (EDIT_UID,Name,Content,TYPE_UID,USER_ID,GROUP_ID) Values (@edituid,@name,@content,@typeuid,@userid,@groupid)", params.ToArray)
		Return id
	End Function

	''' <summary>
	''' Two separate statements run in order: the edit row is deleted first, then every TYPES row
	''' still holding this EDIT_UID is set to NULL.
	''' </summary>
	Public Shared Sub DeleteTypeEdit(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal editUid As Guid)
		ds.ExcecuteNonQuery("DELETE FROM ISH_TORRANOR.TYPE_EDITS WHERE EDIT_UID=@edituid", New System.Data.Common.DbParameter() {ds.GetNewParameter("@edituid", editUid)})
		ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.TYPES SET EDIT_UID=NULL WHERE EDIT_UID=@edituid", New System.Data.Common.DbParameter() {ds.GetNewParameter("@edituid", editUid)})
	End Sub

#End Region

End Class
