''' <summary>
''' Reads and maintains the APPSPACES table through shared methods that each take the data source to
''' run against and keep no state of their own. App spaces can be listed in full by name, or limited
''' to the ones a given user reaches through group assignments plus the global ones. A single row is
''' created under a fresh GUID, read back into an ApplicationSpace, and updated or deleted by that
''' GUID. An app space can also be found from a HID through its parent's assignment row.
''' </summary>
Public Class DataAppSpaces
		Inherits Data

#Region "AppSpace"
	Public Shared Function SelectAppSpaces(ByVal ds As ISH.XMLStructure.ISHDataSource) As System.Data.DataTable
		Return ds.RunQuery("SELECT * FROM ISH_TORRANOR.APPSPACES ORDER BY NAME")
	End Function

	''' <summary>
	''' DISTINCT is needed because a user can be in several groups that are all assigned the same
	''' app space, and each such group would otherwise add its own copy of the row. A non-global app
	''' space qualifies only when WEBCONTENT is 0 and the linking group has GROUPTYPE 1. Rows with
	''' IsGlobal nonzero pass regardless, and the LEFT JOINs keep them even when they have no
	''' assignment at all.
	''' </summary>
	Public Shared Function SelectAppSpaces(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal userId As Integer) As System.Data.DataTable
		Dim strSql As String = "SELECT DISTINCT APPS.* FROM ISH_TORRANOR.APPSPACES AS APPS" & Chr(13) & Chr(10)
		strSql &= "LEFT JOIN (SELECT convert(uniqueidentifier,ID1) AS APPSPACE_UID, ID2 as GROUPID FROM @schema.SEC_ASSIGN WHERE XID=3) AS ASSIGN ON APPS.APPSPACE_UID=ASSIGN.APPSPACE_UID" & Chr(13) & Chr(10)
		strSql &= "LEFT JOIN (SELECT ID1 AS USERID, ID2 as GROUPID FROM @schema.SEC_ASSIGN WHERE XID=1) AS GROUPS ON GROUPS.GROUPID=ASSIGN.GROUPID" & Chr(13) & Chr(10)
		strSql &= "LEFT JOIN ISH_TORRANOR.GROUPS as DOXGR on GROUPS.GROUPID = DOXGR.ID" & Chr(13) & Chr(10)
		strSql &= "WHERE (GROUPS.USERID=@userid AND APPS.WEBCONTENT=0 AND DOXGR.GROUPTYPE=1) OR APPS.IsGlobal <> 0" & Chr(13) & Chr(10)
		Dim parameter As System.Data.Common.DbParameter = ds.GetNewParameter("@userid", userId)
		Return ds.RunQuery(PrepareSql(strSql), parameter)
	End Function


	''' <summary>
	''' Returns Nothing when no row matches; otherwise only the first row is mapped, and the
	''' constructor's seventh argument is always passed as Nothing.
	''' </summary>
	Public Shared Function SelectAppSpace(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal id As Guid) As ApplicationSpace
		Dim app As ApplicationSpace
		Dim dtAppSpace As System.Data.DataTable = ds.RunQuery("SELECT * FROM ISH_TORRANOR.APPSPACES WHERE APPSPACE_UID='" & id.ToString & "'")

		If dtAppSpace IsNot Nothing AndAlso dtAppSpace.Rows.Count > 0 Then
			Dim row As System.Data.DataRow = dtAppSpace.Rows(0)
			app = New ApplicationSpace(CType(row("APPSPACE_UID"), Guid), row("NAME").ToString, row("TABNAME").ToString, row("COMMENT").ToString, row("CONTENT").ToString, row("DOCUMENTROOTFOLDER").ToString, Nothing, row("HELPLINK").ToString, CBool(row("IsGlobal")), row("TemplateType").ToString)
		Else
			app = Nothing
		End If

		Return app
	End Function

	''' <summary>
	''' The GUID is made here rather than by the database, so it can be returned without reading the
	''' row back; columns other than the five listed are not written by this insert.
	''' </summary>
	Public Shared Function InsertAppSpace(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal name As String, ByVal tabName As String, ByVal content As String, ByVal isWebContent As Boolean) As Guid
		Dim id As Guid = Guid.NewGuid
		Dim params As New System.Collections.Generic.List(Of System.Data.Common.DbParameter)
		params.Add(ds.GetNewParameter("@id", id))
		params.Add(ds.GetNewParameter("@name", name))
		params.Add(ds.GetNewParameter("@tabname", tabName))
		params.Add(ds.GetNewParameter("@content", content))
		params.Add(ds.GetNewParameter("@iswebcontent", isWebContent))
		ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.APPSPACES (APPSPACE_UID,NAME,TABNAME,CONTENT,WEBCONTENT) Values (@id,@name,@tabname,@content,@iswebcontent)", params.ToArray)
		Return id
	End Function


	''' <summary>
	''' name, tabname and comment are typed Object, so a caller can pass DBNull.Value as well as a
	''' string; WEBCONTENT, IsGlobal and TemplateType are left as they are.
	''' </summary>
	Public Shared Sub UpdateAppSpace(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal id As Guid, ByVal content As String, ByVal name As Object, ByVal tabname As Object, ByVal comment As Object, ByVal docRootFolder As String, ByVal helpLink As String)
		Dim params As New System.Collections.Generic.List(Of System.Data.Common.DbParameter)
		params.Add(ds.GetNewParameter("content", content))
		params.Add(ds.GetNewParameter("id", id))
		params.Add(ds.GetNewParameter("name", name))
		params.Add(ds.GetNewParameter("tabname", tabname))
		params.Add(ds.GetNewParameter("comment", comment))
		params.Add(ds.GetNewParameter("docroot", docRootFolder))
		params.Add(ds.GetNewParameter("HELPLINK", helpLink))
		ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.APPSPACES SET CONTENT=@content, NAME=@name, TABNAME=@tabname, COMMENT=@comment, DOCUMENTROOTFOLDER=@docroot, HELPLINK=@HELPLINK WHERE APPSPACE_UID=@id", params.ToArray)
	End Sub


	''' <summary>
	''' Only the APPSPACES row is removed; SEC_ASSIGN rows that refer to this GUID are not touched
	''' here.
	''' </summary>
	Public Shared Sub DeleteAppSpace(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal id As Guid)
		ds.ExcecuteNonQuery("DELETE FROM ISH_TORRANOR.APPSPACES WHERE APPSPACE_UID='" & id.ToString & "'")
	End Sub


	''' <summary>
	''' Looks up the parent of the given HID, not the HID itself, and returns the first matching
	''' assignment's Id2 as a string, or String.Empty when there is none; with several matches the
	''' row taken is not fixed, as the query has no ORDER BY.
	''' </summary>
	Public Shared Function GetAppSpaceUid(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal hidValue As String) As String
		Dim appSpaceUid As String = String.Empty
		Dim parentHid As String = HID.GetHIDParent(hidValue, 0)
		Dim params As New List(Of System.Data.Common.DbParameter)({ds.GetNewParameter("hid", parentHid)})

		Dim strSql As String = "select asg.Id2 as APPSPACE_UID from ISH_TORRANOR.SEC_ASSIGN asg" & Chr(13) & Chr(10)
		strSql &= "inner join ISH_TORRANOR.PIDX p on asg.Id1 = p.[UID]" & Chr(13) & Chr(10)
		strSql &= "where asg.XID = 10 and p.hid = @hid"
		Dim result As System.Data.DataTable = ds.RunQuery(strSql, params.ToArray)
		If Not result Is Nothing AndAlso result.Rows.Count > 0 Then
			appSpaceUid = CStr(result.Rows(0)("APPSPACE_UID"))
		End If
		Return appSpaceUid
	End Function
#End Region


End Class
