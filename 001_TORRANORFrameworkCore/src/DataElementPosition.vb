' Stores where PIDX items sit on DWG/DWF drawings and which markup symbol settings each type has
' per representation, through shared, stateless methods. Symbol data resolves in three steps: the
' type's TYPE_MARKUP_SYMBOLS row for the representation, then its row for the parent
' representation, then the representation defaults, where the representation's own default beats
' its parent's. Both single-value lookups and the drawing query follow that order, and the drawing
' query also multiplies scales along the chain. Positions are matched by a DWF name built by
' DwfFileNameFromPath, so writers and readers must derive it alike.
Imports System.IO
Imports ISH.XMLStructure
Imports ISH.BLL
Imports system.data.common
Public Class DataElementPosition
		Inherits Data

#Region "ElementPosition"
	Public Shared Function SelectAssignedMarkupSymbolName(ByVal ds As ISHDataSource, ByVal typeUid As Guid, ByVal representation As Guid) As String
		Dim strSql As String = "
													declare @result nvarchar(max)
													declare @DefaultSymbolName nvarchar(max)
													declare @ParentRepUid uniqueidentifier

													select @ParentRepUid = rep.PARENT_UID
													, @DefaultSymbolName = COALESCE(rep.DEFAULT_SYMBOL_NAME, prep.DEFAULT_SYMBOL_NAME)
													from ISH_torranor.[MARKUP_SYMBOL_REPRESENTATION] rep
													left join ISH_torranor.[MARKUP_SYMBOL_REPRESENTATION] prep on rep.PARENT_UID = prep.UID
													where rep.[UID] = @repuid	

													SELECT @result=symb.SYMBOL_NAME
													FROM ISH_torranor.TYPE_MARKUP_SYMBOLS symb
													where TYPE_UID=@typeUid and 
													symb.REPRESENTATION_UID = @repUid

													if (@result is null)
													begin

														SELECT @result=symb.SYMBOL_NAME
														FROM ISH_torranor.TYPE_MARKUP_SYMBOLS symb
														where TYPE_UID=@typeUid and 
														symb.REPRESENTATION_UID = @ParentRepUid

														if (@result is null)
														begin
															select @result = @DefaultSymbolName
														end
													end

													select isnull(@result,'')
"
		Return CStr(ds.GetValue(PrepareSql(strSql), ds.GetNewParameter("@typeUid", typeUid), ds.GetNewParameter("@repUid", representation)))
	End Function

	''' <summary>
	''' Uses the same three-step fallback as SelectAssignedMarkupSymbolName, applied to
	''' SCRIPTICON_HANDLER_NAME and DEFAULT_SCRIPTICON_HANDLER_NAME. An empty string means no
	''' handler resolved at any level.
	''' </summary>
	Public Shared Function SelectAssignedScriptHandler(ByVal ds As ISHDataSource, ByVal typeUid As Guid, ByVal representation As Guid) As String
		Dim strSql As String = "
													declare @result nvarchar(max)
													declare @DefaultScriptIconHandlerName nvarchar(max)
													declare @ParentRepUid uniqueidentifier

													select @ParentRepUid = rep.PARENT_UID
													, @defaultScriptIconHandlerName = COALESCE(rep.DEFAULT_SCRIPTICON_HANDLER_NAME, prep.DEFAULT_SCRIPTICON_HANDLER_NAME)
													from ISH_torranor.[MARKUP_SYMBOL_REPRESENTATION] rep
													left join ISH_torranor.[MARKUP_SYMBOL_REPRESENTATION] prep on rep.PARENT_UID = prep.UID
													where rep.[UID] = @repuid	

													SELECT @result=symb.SCRIPTICON_HANDLER_NAME
													FROM ISH_torranor.TYPE_MARKUP_SYMBOLS symb
													where TYPE_UID=@typeUid and 
													symb.REPRESENTATION_UID = @repUid

													if (@result is null)
													begin

														SELECT @result=symb.SCRIPTICON_HANDLER_NAME
														FROM ISH_torranor.TYPE_MARKUP_SYMBOLS symb
														where TYPE_UID=@typeUid and 
														symb.REPRESENTATION_UID = @ParentRepUid

														if (@result is null)
														begin
															select @result = @defaultScriptIconHandlerName
														end
													end

													select isnull(@result,'')
"
		Return CStr(ds.GetValue(PrepareSql(strSql), ds.GetNewParameter("@typeUid", typeUid), ds.GetNewParameter("@repUid", representation)))
	End Function

	''' <summary>
	''' In VB a Nothing string compares equal to String.Empty, so both an empty and a missing path
	''' leave the path and name columns as NULL. For example, a dwfFullPath of plans\A1.dwg.dwf
	''' stores DWF_PATH plans and DWF_NAME A1.dwf. Z is always written as 0 while the height goes to
	''' Z_REL, and the new POS_UID is generated here and not returned.
	''' </summary>
	Public Shared Sub InsertPosition(ByVal ds As ISHDataSource, ByVal pidxUid As Guid, ByVal dwgFullPath As String, ByVal dwfFullPath As String, ByVal x As Double, ByVal y As Double, ByVal zrel As Double, ByVal coordSystem As String, ByVal zuRkvId As String, ByVal zuRkvIdGewerk As Integer?)
		Dim dwgPath As Object = System.DBNull.Value
		Dim dwgName As Object = System.DBNull.Value
		Dim dwfPath As Object = System.DBNull.Value
		Dim dwfName As Object = System.DBNull.Value
		If dwgFullPath <> String.Empty Then
			dwgPath = IO.Path.GetDirectoryName(dwgFullPath)
			dwgName = DwgFileNameFromPath(dwgFullPath)
		End If

		If dwfFullPath <> String.Empty Then
			dwfPath = IO.Path.GetDirectoryName(dwfFullPath)
			dwfName = DwfFileNameFromPath(dwfFullPath)
		End If

		Dim insert As New InsertUpateManager(ds, "ISH_TORRANOR.PIDX_POSITION")
		insert.AddDataParameter("POS_UID", Guid.NewGuid)
		insert.AddDataParameter("PIDX_UID", pidxUid)
		insert.AddDataParameter("DWG_PATH", dwgPath)
		insert.AddDataParameter("DWG_NAME", dwgName)
		insert.AddDataParameter("DWF_PATH", dwfPath)
		insert.AddDataParameter("DWF_NAME", dwfName)
		insert.AddDataParameter("X", x)
		insert.AddDataParameter("Y", y)
		insert.AddDataParameter("Z", 0)
		insert.AddDataParameter("Z_REL", zrel)
		insert.AddDataParameter("COORD_SYSTEM", coordSystem)
		insert.AddDataParameter("ZU_RKV_ID", zuRkvId)
		insert.AddDataParameter("ZU_RKV_GEWERK_ID", zuRkvIdGewerk)
		insert.PerformInsert()
	End Sub
	''' <summary>
	''' Changes only the coordinates, the coordinate system and the two ZU_RKV columns. The drawing
	''' columns, Z and PIDX_UID stay as inserted, so an update never moves a position to another
	''' drawing.
	''' </summary>
	Public Shared Sub UpdatePosition(ByVal ds As ISHDataSource, ByVal posUid As Guid, ByVal x As Double, ByVal y As Double, ByVal zrel As Double, ByVal coordSystem As String, ByVal zuRkvId As String, ByVal zuRkvIdGewerk As Integer?)
		Dim update As New InsertUpateManager(ds, "ISH_TORRANOR.PIDX_POSITION")
		update.AddDataParameter("X", x)
		update.AddDataParameter("Y", y)
		update.AddDataParameter("Z_REL", zrel)
		update.AddDataParameter("COORD_SYSTEM", coordSystem)
		update.AddDataParameter("ZU_RKV_ID", zuRkvId)
		update.AddDataParameter("ZU_RKV_GEWERK_ID", zuRkvIdGewerk)
		update.AddWhereParameter("POS_UID", posUid)
		update.PerformUpdate()
	End Sub

	''' <summary>
	''' Same as the other overload, but leaves ZU_RKV_ID and ZU_RKV_GEWERK_ID unchanged.
	''' </summary>
	Public Shared Sub UpdatePosition(ByVal ds As ISHDataSource, ByVal posUid As Guid, ByVal x As Double, ByVal y As Double, ByVal zrel As Double, ByVal coordSystem As String)
		Dim update As New InsertUpateManager(ds, "ISH_TORRANOR.PIDX_POSITION")
		update.AddDataParameter("X", x)
		update.AddDataParameter("Y", y)
		update.AddDataParameter("Z_REL", zrel)
		update.AddDataParameter("COORD_SYSTEM", coordSystem)
		update.AddWhereParameter("POS_UID", posUid)
		update.PerformUpdate()

	End Sub

	''' <summary>
	''' Removes one position by its POS_UID; the PIDX row it belongs to is kept.
	''' </summary>
	Public Shared Sub DeletePosition(ByVal ds As ISHDataSource, ByVal posUid As Guid)
		ds.ExcecuteNonQuery("DELETE FROM ish_torranor.pidx_position where pos_uid=@posid", ds.GetNewParameter("posid", posUid))
	End Sub

	'Liest die Elemente der Position aus welche auf der angemeldeten DWF sind und den Markup Symbol Handler der representation
	'haben. Also die die gezeichnet werden sollen.
	Public Shared Function SelectPositionsByDwfName(ByVal ds As ISHDataSource, ByVal dwfName As String, ByVal handlerName As String, ByVal representatuinUid As Guid) As DataTable
		' The first SELECT fixes the representation defaults: names take the representation's
		' value or else its parent's, while both scales multiply the two levels with NULL counted
		' as 1. Per position, names then fall from the type's row for @repuid, to its
		' parent-representation row, to those defaults, but scales multiply all three. For
		' example, symb.SCALE 2, symbParent.SCALE 3, DEFAULT_SCALE 0.5 and a NULL parent default
		' give 2*3*0.5*1 = 3. Only STATE 10 rows whose resolved handler equals @handlername
		' return, and dwfName is compared as given, so pass the bare name such as A1.dwf.
		Dim strSql As String = "
			declare @DefaultScriptIconHandlerName nvarchar(max)
			declare @DefaultScale float
			declare @DefaultTextScale float
			declare @DefaultSymbolName nvarchar(max)
			declare @ParentRepUid uniqueidentifier
			declare @DefaultLayerName nvarchar(max)

			select @ParentRepUid = rep.PARENT_UID
			, @defaultScriptIconHandlerName = COALESCE(rep.DEFAULT_SCRIPTICON_HANDLER_NAME, prep.DEFAULT_SCRIPTICON_HANDLER_NAME)
			, @DefaultScale = COALESCE(rep.DEFAULT_SCALE,1) * COALESCE(prep.DEFAULT_SCALE,1)
			, @DefaultTextScale = COALESCE(rep.DEFAULT_TEXT_SCALE,1) * COALESCE(prep.DEFAULT_TEXT_SCALE,1)
			, @DefaultSymbolName = COALESCE(rep.DEFAULT_SYMBOL_NAME, prep.DEFAULT_SYMBOL_NAME)
			, @DefaultLayerName = COALESCE(rep.DEFAULT_LAYER_NAME, prep.DEFAULT_LAYER_NAME)
			from ISH_torranor.[MARKUP_SYMBOL_REPRESENTATION] rep
			left join ISH_torranor.[MARKUP_SYMBOL_REPRESENTATION] prep on rep.PARENT_UID = prep.UID
			where rep.[UID] = @repuid	

			select pos.* ,p.*, 
			COALESCE(symb.REPRESENTATION_UID,@repuid) REPRESENTATION_UID,
			COALESCE(symb.SCRIPTICON_HANDLER_NAME,symbParent.SCRIPTICON_HANDLER_NAME,@defaultScriptIconHandlerName) SCRIPTICON_HANDLER_NAME
			,COALESCE(symb.LAYER_NAME,symbParent.LAYER_NAME,@DefaultLayerName) LAYER_NAME
			,(isnull(symb.SCALE,1) * isnull(symbParent.SCALE,1) * @DefaultScale) SCALE
			,(isnull(symb.TEXTSCALE,1) * isnull(symbParent.TEXTSCALE,1) * @DefaultTextScale) TEXTSCALE
			,COALESCE(symb.SYMBOL_NAME,symbParent.SYMBOL_NAME,@DefaultSymbolName) SYMBOL_NAME

			from ish_torranor.pidx_position As pos
			inner join ish_torranor.PIDX as p on pos.PIDX_UID = p.[UID]
			inner join ish_torranor.TYPES As t On p.TYPE_UID = t.TYPE_UID
			left join ish_torranor.TYPE_MARKUP_SYMBOLS as symb on p.TYPE_UID = symb.TYPE_UID and symb.REPRESENTATION_UID=@repuid
			left join ish_torranor.TYPE_MARKUP_SYMBOLS as symbParent on p.TYPE_UID = symbParent.TYPE_UID and symbParent.REPRESENTATION_UID=@ParentRepUid
			where  p.[STATE] = 10 and pos.dwf_name=@dwfname and COALESCE(symb.SCRIPTICON_HANDLER_NAME,symbParent.SCRIPTICON_HANDLER_NAME,@defaultScriptIconHandlerName) = @handlername

"
		' The join condition pins symb.REPRESENTATION_UID to @repuid, so every returned row
		' reports @repuid whether or not the type has its own row. The inner join to TYPES drops
		' positions whose PIDX type has no TYPES row.
		Return ds.RunQuery(strSql, ds.GetNewParameter("@dwfname", dwfName), ds.GetNewParameter("@handlername", handlerName), ds.GetNewParameter("@repuid", representatuinUid))
	End Function

	''' <summary>
	''' Unlike SelectPositionsByDwfName, this takes a full path and derives the DWF name itself, so
	''' plans\A1.dwg.dwf and plans\A1.dwf both match A1.dwf. The leading isnull column gives callers
	''' a Z_REL of 0 when the stored value is NULL.
	''' </summary>
	Public Shared Function SelectPosition(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal dwfPath As String, ByVal pidxUid As Guid, ByVal representatuinUid As Guid) As DataTable
		Dim strSql As String = "select isnull(Z_REL,0) Z_REL, pos.*,p.*" & Chr(13) & Chr(10)


		strSql &= "from ish_torranor.pidx_position As pos" & Chr(13) & Chr(10)
		strSql &= "inner join ish_torranor.PIDX as p on pos.PIDX_UID = p.[UID]" & Chr(13) & Chr(10)
		strSql &= "inner join ish_torranor.TYPES As t On p.TYPE_UID = t.TYPE_UID" & Chr(13) & Chr(10)

		strSql &= "where pos.dwf_name=@dwfname and p.[STATE] = 10" & Chr(13) & Chr(10)

		strSql &= "and pos.pidx_uid=@pidxuid --and symb.REPRESENTATION_UID = @repuid"


		Return ds.RunQuery(strSql, ds.GetNewParameter("@dwfname", DwfFileNameFromPath(dwfPath)), ds.GetNewParameter("@pidxuid", pidxUid), ds.GetNewParameter("@repuid", representatuinUid))
	End Function

	''' <summary>
	''' Strips up to two extensions before adding .dwf. A1.dwg.dwf becomes A1.dwg, then A1, then
	''' A1.dwf. A1.dwf becomes A1, stays A1 on the second pass, and also ends as A1.dwf.
	''' </summary>
	Public Shared Function DwfFileNameFromPath(ByVal path As String) As String
		Return IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(path)) & ".dwf"
	End Function
	''' <summary>
	''' Strips one extension only: plans\A1.dwg gives A1.dwg.
	''' </summary>
	Public Shared Function DwgFileNameFromPath(ByVal path As String) As String
		Return IO.Path.GetFileNameWithoutExtension(path) & ".dwg"
	End Function

	''' <summary>
	''' The row must carry TYPE_UID, the representation's key in UID, and the five symbol columns.
	''' Empty names are stored as NULL, so the lookups above fall through to the parent
	''' representation and the defaults instead of resolving to an empty value. NULL scales become
	''' 1, the neutral factor in the scale product. The existence check decides between an update,
	''' with the two keys in the WHERE, and an insert, with the keys as data.
	''' </summary>
	Public Shared Sub InsertUpdateTypeMarkupSymbol(ByVal ds As ISHDataSource, ByVal row As DataRow)
		Dim TypeUid As Guid = CType(row("TYPE_UID"), Guid)
		Dim RepUid As Guid = CType(row("UID"), Guid)
		Dim sriptIconHandlerName As String = row("SCRIPTICON_HANDLER_NAME").ToString
		Dim symbolnName As String = row("SYMBOL_NAME").ToString
		Dim layerName As String = row("LAYER_NAME").ToString
		Dim scale As Double = CDbl(If(IsDBNull(row("SCALE")), 1, row("SCALE")))
		Dim textScale As Double = CDbl(If(IsDBNull(row("TEXTSCALE")), 1, row("TEXTSCALE")))


		Dim bExistsTypeMarkupSymbol As Boolean = ExistsTypeMarkupSymbol(ds, TypeUid, RepUid)

		Dim insertupdate As New InsertUpateManager(ds, "ISH_TORRANOR.TYPE_MARKUP_SYMBOLS")
		insertupdate.AddDataParameter("SYMBOL_NAME", If(symbolnName <> String.Empty, CType(symbolnName, Object), DBNull.Value))
		insertupdate.AddDataParameter("SCRIPTICON_HANDLER_NAME", If(sriptIconHandlerName <> String.Empty, CType(sriptIconHandlerName, Object), DBNull.Value))
		insertupdate.AddDataParameter("LAYER_NAME", If(layerName <> String.Empty, CType(layerName, Object), DBNull.Value))
		insertupdate.AddDataParameter("SCALE", scale)
		insertupdate.AddDataParameter("TEXTSCALE", textScale)

		If bExistsTypeMarkupSymbol Then
			insertupdate.AddWhereParameter("TYPE_UID", TypeUid)
			insertupdate.AddWhereParameter("REPRESENTATION_UID", RepUid)
			insertupdate.PerformUpdate()
		Else
			insertupdate.AddDataParameter("TYPE_UID", TypeUid)
			insertupdate.AddDataParameter("REPRESENTATION_UID", RepUid)
			insertupdate.PerformInsert()
		End If
	End Sub

	''' <summary>
	''' True when the lookup yields anything other than Nothing; the returned type_uid value itself
	''' is not used.
	''' </summary>
	Public Shared Function ExistsTypeMarkupSymbol(ByVal ds As ISHDataSource, ByVal typeUid As Guid, ByVal representatuinUid As Guid) As Boolean
		Return (ds.GetValue("select type_uid from ISH_TORRANOR.TYPE_MARKUP_SYMBOLS where type_uid=@typeuid and REPRESENTATION_UID = @repuid", New DbParameter() {ds.GetNewParameter("typeuid", typeUid), ds.GetNewParameter("repuid", representatuinUid)}) IsNot Nothing)
	End Function

	''' <summary>
	''' After removal, lookups for this type and representation fall back to the parent
	''' representation's row and then to the defaults.
	''' </summary>
	Public Shared Sub DeleteTypeMarkupSymbol(ByVal ds As ISHDataSource, ByVal typeUid As Guid, ByVal representatuinUid As Guid)
		ds.ExcecuteNonQuery("delete from ISH_TORRANOR.TYPE_MARKUP_SYMBOLS where type_uid=@typeuid and REPRESENTATION_UID = @repuid", New DbParameter() {ds.GetNewParameter("typeuid", typeUid), ds.GetNewParameter("repuid", representatuinUid)})
	End Sub

	''' <summary>
	''' Returns every row, unfiltered and in no fixed order.
	''' </summary>
	Public Shared Function SelectTypeMarkupSymbols(ByVal ds As ISHDataSource) As DataTable
		Dim strSql As String = "select * from ISH_TORRANOR.TYPE_MARKUP_SYMBOLS"
		Return ds.RunQuery(strSql)
	End Function
#End Region

End Class
