' Data-access helpers for versioned RKVI records, all run against an ISHDataSource. They read and
' write hierarchy rows in PIDX, area rows in OT_RKVI, assignment rows with typed values, and
' property-assignment links in PIDX_ASSIGNS. A group of comparison queries gives one version's
' items against the stock (Bestand) data or against another version, and marks each row with a
' ChangeState and a ROWCOLOR. AttributesToTable and AttributesFromTable convert the ATTRIBUTES
' string into per-attribute columns and back, and GetAttributes and UpdateAttributes read and
' write that string. Nearly all SQL goes through PrepareSql, and nearly all inputs are passed as
' parameters from GetNewParameter.
Imports ISH.XMLStructure
Imports System.Windows.Media
Imports ISH.BLL
Imports TORRANOR.Framework.Core.ModuleLayers.RKVI

Namespace ModuleLayers.RKVI
    ''' <summary>
    ''' Diese Klasse enthält alle Datenzugriffsfunktionen für 
    ''' </summary>

    Public Class DBLayerRKVI
        Inherits Data

        ''' <summary>
        ''' Row colours for the comparison results. Each query formats one of these into the
        ''' ROWCOLOR column through String.Format, so the column holds the colour's string form.
        ''' Changed is used for matched 'S' rows, Missing for 'BN' rows (only in the stock or
        ''' comparison side) and Added for 'VN' rows (only in the version).
        ''' </summary>
        Public Class ChangesColors
            Public Shared ReadOnly Changed As Color = Colors.LightYellow
            Public Shared ReadOnly Missing As Color = Colors.IndianRed
            Public Shared ReadOnly Added As Color = Colors.LightGreen
        End Class

        ''' <summary>
        ''' Key names for OT_RKVI_ASSIGN_VALUES.SCHLUESSEL. Miete_TF_Prozent has the same text as
        ''' the key that InsertMietePercentAssign writes.
        ''' </summary>
        Public Class AssignKeys
            Public Const Miete_TF_Prozent As String = "Miete_TF_Prozent"
        End Class

        ''' <summary>
        ''' Prefixes for the dynamic columns that AttributesToTable creates and AttributesFromTable
        ''' reads. A name column and its value column share the same tail, so swapping one prefix
        ''' for the other turns a name column into its value column.
        ''' </summary>
        Public Const AttNameColStart As String = "ATT_NAME_"
        Public Const AttValueColStart As String = "ATT_VALUE_"

        ''' <summary>
        ''' Holt eine Liste der verfügbaren Versionen
        ''' </summary>
        Public Shared Function GetVersions(ByVal ds As ISHDataSource) As DataTable

            ' SQL Text
            Dim selSql As String = "SELECT * FROM @schema.PIDX WHERE TYPE_UID = @tuid and STATE = 10 and not HID like '@%' order by NAME "

            ' Only rows of the version type in STATE 10 are returned, and HIDs that start with '@'
            ' are left out. DeleteLiegFromVersion sets STATE to 30, and rows in that state drop
            ' out of this query and the other STATE = 10 filters.
            Return ds.RunQuery(PrepareSql(selSql), ds.GetNewParameter("@tuid", FixedGUIDs.RKVI_TypeID_Version))

        End Function

        ''' <summary>
        ''' Returns every QRR_TEILFLAECHEN_ITEMS row whose HID starts with versionHid, joined to its
        ''' PIDX row. The usage-category and usage-text columns come from T_FLNUTZ. That join
        ''' compares both the usage ID and the norm ID in lower case, so a difference in letter case
        ''' does not lose the match, and a missing usage still leaves the row in place.
        ''' </summary>
        Public Shared Function GetVersionRoomsHID(ByVal ds As ISHDataSource, versionHid As String) As DataTable

            ' SQL Text

            Dim selSql As String = "SELECT qrr.*,p.*,n.FLNUTZ_KAT,n.FLNUTZ_TEXT FROM @schema.[QRR_TEILFLAECHEN_ITEMS] qrr 
							inner join ISH_torranor.PIDX p on qrr.UID = p.UID 
							left join T_FLNUTZ n on lower(qrr.FL_NUTZ_ID) = lower(n.FLNUTZ_ID) and lower(qrr.FL_NUTZ_NORMID) = lower(n.FLNORM_ID)
						WHERE qrr.HID like @hid + '%'  
						order by p.NAME "

            Return ds.RunQuery(PrepareSql(selSql),
                               ds.GetNewParameter("@hid", versionHid))
        End Function

        ''' <summary>
        ''' ISNULL makes a row with a NULL HID return an empty string, not a null.
        ''' </summary>
        Public Shared Function GetHid(ByVal ds As ISHDataSource, uid As Guid) As String

            Dim selSql As String = "SELECT ISNULL(HID,'') HID FROM @schema.PIDX WHERE UID = @uid"

            Return ds.GetValue(PrepareSql(selSql), ds.GetNewParameter("@uid", uid))
        End Function
        ''' <summary>
        ''' Looks up the UID that belongs to an exact HID.
        ''' </summary>
        Public Shared Function GetUid(ByVal ds As ISHDataSource, Hid As String) As Guid

            Dim selSql As String = "SELECT UID FROM @schema.PIDX WHERE HID = @hid"
            Dim uid As Object = ds.GetValue(PrepareSql(selSql), ds.GetNewParameter("@hid", Hid))

            ' When GetValue gives Nothing, Return Nothing in a function typed Guid hands back
            ' Guid.Empty, so callers should test the result against Guid.Empty.
            If uid Is Nothing Then
                Return Nothing
            End If

            Return DirectCast(uid, Guid)
        End Function

        ''' <summary>
        ''' Finds the active OT_RKVI row for one rkv_id inside a single version.
        ''' </summary>
        Public Shared Function GetItem(ByVal ds As ISHDataSource, version As Guid, rkv_id As String) As DataTable

            Dim selSql As String = "select * from @schema.OT_RKVI r" + vbNewLine
            ' The subquery turns the version UID into that version's HID plus '%', so only items
            ' whose HID lies under that version's HID are matched. If the UID is unknown, the
            ' subquery is NULL and no rows come back.
            selSql += "inner join @schema.PIDX p on r.UID = p.UID and p.HID like (select HID + '%' from @schema.pidx where UID = @vuid)" + vbNewLine
            selSql += "where p.RKV_ID = @rkv_id and p.STATE = 10 and r.END_DATE is null" + vbNewLine

            Return ds.RunQuery(PrepareSql(selSql),
                               ds.GetNewParameter("@vuid", version),
                               ds.GetNewParameter("@rkv_id", rkv_id))

        End Function
        ''' <summary>
        ''' Returns all active items (STATE 10, no END_DATE) under the version HID, ordered by HID.
        ''' The '%' is appended here, so the caller passes the bare version HID.
        ''' </summary>
        Public Shared Function GetItems(ByVal ds As ISHDataSource, versionHid As String) As DataTable

            Dim selSql As String = "select * from @schema.OT_RKVI r" + vbNewLine
            selSql += "inner join @schema.PIDX p on r.UID = p.UID" + vbNewLine
            ' The first six characters of RKV_ID are matched to the property ID. The first ten
            ' characters are matched to the property ID and object ID joined with '-'. Both are
            ' left joins, so an item keeps its row even when either lookup finds nothing.
            selSql += "left join T_LIEGENSCHAFT l on left(p.RKV_ID,6) = l.LIEGID
						  left join t_objekt obj on obj.liegid + '-' + obj.objid = left(rkv_id,10)" & vbNewLine
            selSql += "where p.STATE = 10 and r.END_DATE is null and p.HID like @hid" + vbNewLine
            selSql += "order by p.HID" + vbNewLine

            Return ds.RunQuery(PrepareSql(selSql),
                               ds.GetNewParameter("@hid", versionHid + "%"))
        End Function
        ''' <summary>
        ''' Built on GetItem. A UID is returned only when exactly one active item matches.
        ''' </summary>
        Public Shared Function GetItemUid(ByVal ds As ISHDataSource, version As Guid, rkv_id As String) As Guid

            Dim selDt As DataTable = GetItem(ds, version, rkv_id)
            ' Zero matching rows, several matching rows, or a null table all give Guid.Empty, so
            ' an ambiguous rkv_id counts the same as a missing one.
            If selDt?.Rows.Count = 1 Then
                Return If(selDt.Rows(0)("UID"), New Guid)
            Else
                Return Guid.Empty
            End If

        End Function

        ''' <summary>
        ''' Works out the next free version code from the highest version number found so far.
        ''' </summary>
        Public Shared Function GetNewVersionHID(ByVal ds As ISHDataSource) As String
            ' The number part is taken from the first HID part returned by GetHIDPart, with 'V'
            ' removed and the rest converted to int. The largest value plus one is padded to five
            ' digits. Example: with V00007 as the highest, 7+1 gives '00008' and the result is
            ' 'V00008'. If no row qualifies, ISNULL uses 1, so the first result is 'V00002'.
            Dim selSql As String = "select 'V' + right('00000' + lower(isnull( max(TRY_CONVERT(int,replace(@schema.GetHIDPart(HID,1,1),'V',''))) ,1)+ 1) ,5)" + vbNewLine
            selSql += "from @schema.PIDX" + vbNewLine
            ' Only top-level (INTEND=1) 'RKVI-' rows take part. TRY_CONVERT returns NULL for text
            ' that is not a number, and NULL <> 0 is not true, so such parts are excluded along
            ' with parts equal to zero.
            selSql += "where HID like 'RKVI-%' and INTEND=1 and TRY_CONVERT(int,replace(@schema.GetHIDPart(HID,1,1),'V','')) <> 0" + vbNewLine

            Return ds.GetValue(PrepareSql(selSql))
        End Function

        ''' <summary>
        ''' Lists the property assignments stored for a version HID, with the property details
        ''' joined in. These rows are written by SetLiegAssign and removed by DeleteLiegAssign by
        ''' their ID.
        ''' </summary>
        Public Shared Function GetLiegAssigns(ByVal ds As ISHDataSource, hid As String) As DataTable

            Dim selSql As String = "select * from @schema.PIDX_ASSIGNS ps" + vbNewLine
            selSql += "left join T_LIEGENSCHAFT l on ps.ID2 = l.LIEGID" + vbNewLine
            ' The assignment type GUID is placed into the SQL text as a literal, while the HID
            ' stays a parameter. The comparison queries use the same XID and ID1 pair to decide
            ' which stock items belong to a version.
            selSql += String.Format("where XID = '{0}' and ID1 = @hid", FixedGUIDs.AssignType_Liegenschaftszuweisung) & vbNewLine

            Return ds.RunQuery(PrepareSql(selSql),
                               ds.GetNewParameter("@hid", hid))

        End Function

        ''' <summary>
        ''' Reads the raw ATTRIBUTES string of one OT_RKVI row, with NULL turned into an empty
        ''' string. AttributesToTable is the method that splits this format into columns.
        ''' </summary>
        Public Shared Function GetAttributes(ByVal ds As ISHDataSource, uid As String) As String
            Dim selSql As String = "select top 1 isnull(Attributes,'') ATTRIBUTES from @schema.OT_RKVI where [UID]=@uid" + vbNewLine

            Return ds.GetValue(PrepareSql(selSql), ds.GetNewParameter("@uid", uid))

        End Function
        ''' <summary>
        ''' Overwrites ATTRIBUTES for the row with this UID. AttributesFromTable builds a string in
        ''' the same format.
        ''' </summary>
        Public Shared Sub UpdateAttributes(ByVal ds As ISHDataSource, uid As String, attributes As String)
            Dim im As New InsertUpateManager(ds, PrepareSql("@schema.OT_RKVI"))
            im.AddDataParameter("ATTRIBUTES", attributes)
            im.AddWhereParameter("UID", uid)
            im.PerformUpdate()

        End Sub


        ''' <summary>
        ''' Links a property ID (ID2) to a version HID (ID1) under the property-assignment type. The
        ''' comparison queries then take in every stock item whose BESTAND_RKV_ID starts with that
        ''' property ID. Nothing here checks for an existing link, so calling it twice stores two
        ''' rows.
        ''' </summary>
        Public Shared Sub SetLiegAssign(ByVal ds As ISHDataSource, hid As String, liegID As String)

            Dim im As New InsertUpateManager(ds, PrepareSql("@schema.PIDX_ASSIGNS"))
            im.AddDataParameter("XID", FixedGUIDs.AssignType_Liegenschaftszuweisung)
            im.AddDataParameter("ID1", hid)
            im.AddDataParameter("ID2", liegID)

            im.PerformInsert()

        End Sub

        ''' <summary>
        ''' Deletes one property assignment by its numeric ID, as returned in the GetLiegAssigns
        ''' rows.
        ''' </summary>
        Public Shared Sub DeleteLiegAssign(ByVal ds As ISHDataSource, id As Integer)

            Dim selSql As String = "DELETE FROM @schema.PIDX_ASSIGNS WHERE ID=@id"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@id", id))
        End Sub

        ''' <summary>
        ''' Returns the assignment rows that match version, area, key and one exact ID2 value.
        ''' </summary>
        Public Shared Function GetAssign(ByVal ds As ISHDataSource, versionUid As Guid, tfUid As Guid, assignKey As Guid, id2 As String) As DataTable

            Dim selSql As String = "select * from @schema.OT_RKVI_ASSIGN where VERSIONUID=@vid and TFUID=@tfid and ASSIGNKEY=@akey and ID2=@id2"
            Return ds.RunQuery(PrepareSql(selSql),
                               ds.GetNewParameter("@vid", versionUid),
                               ds.GetNewParameter("@tfid", tfUid),
                               ds.GetNewParameter("@akey", assignKey),
                               ds.GetNewParameter("@id2", id2))

        End Function

        ''' <summary>
        ''' Same as the other overload but without the ID2 filter, so it returns every target
        ''' assigned under this key.
        ''' </summary>
        Public Shared Function GetAssign(ByVal ds As ISHDataSource, versionUid As Guid, tfUid As Guid, assignKey As Guid) As DataTable

            Dim selSql As String = "select * from @schema.OT_RKVI_ASSIGN where VERSIONUID=@vid and TFUID=@tfid and ASSIGNKEY=@akey"
            Return ds.RunQuery(PrepareSql(selSql),
                               ds.GetNewParameter("@vid", versionUid),
                               ds.GetNewParameter("@tfid", tfUid),
                               ds.GetNewParameter("@akey", assignKey))

        End Function
        ''' <summary>
        ''' Returns the rental-area assignments (key RKVI_Zuweisung_Mietareal) of one area in one
        ''' version, with the T_MIET_AREAL details joined by a case-insensitive ID match.
        ''' </summary>
        Public Shared Function GetMietArealAssign(ByVal ds As ISHDataSource,
                                                  versionUid As Guid, tfUid As Guid, Optional newArealID As Integer = 0) As DataTable

            Dim selSql As String = "select * from @schema.OT_RKVI_ASSIGN ra
														left join T_MIET_AREAL a on lower(ra.ID2) = lower(a.AREAL_ID)
														where VERSIONUID=@vid and TFUID=@tfid and ASSIGNKEY=@akey" & vbNewLine

            ' With a positive newArealID, only existing assignments of the same MIET_TYP as that
            ' area are kept. When the value is 0 the extra clause is left out, and the @naid
            ' parameter is still passed but not referenced.
            If newArealID > 0 Then
                selSql += "and a.MIET_TYP = (select top 1 MIET_TYP from T_MIET_AREAL where AREAL_ID = @naid)"
            End If

            Return ds.RunQuery(PrepareSql(selSql),
                               ds.GetNewParameter("@vid", versionUid),
                               ds.GetNewParameter("@tfid", tfUid),
                               ds.GetNewParameter("@akey", FixedGUIDs.RKVI_Zuweisung_Mietareal),
                               ds.GetNewParameter("@naid", newArealID))

        End Function


        ''' <summary>
        ''' Inserts a new assignment row with a new GUID and returns that GUID.
        ''' </summary>
        Public Shared Function SetAssign(ByVal ds As ISHDataSource, versionUid As Guid, tfUid As Guid, assignKey As Guid, id2 As String) As Guid

            Dim im As New InsertUpateManager(ds, PrepareSql("@schema.OT_RKVI_ASSIGN"))
            im.AddDataParameter("UID", Guid.NewGuid)
            im.AddDataParameter("VERSIONUID", versionUid)
            im.AddDataParameter("TFUID", tfUid)
            im.AddDataParameter("ASSIGNKEY", assignKey)
            im.AddDataParameter("ID2", id2)

            im.PerformInsert()

            ' The returned value is the UID that was generated above, read back from the manager's
            ' data parameters, not a value read from the database.
            Return DirectCast(im.DataParameters("uid").Value, Guid)

        End Function


        ''' <summary>
        ''' Returns the 'S' rows: version areas whose RKV_ID matches a stock item of the version's
        ''' assigned properties. The VERSION_* columns sit next to all stock columns, so a caller
        ''' can compare the two sides.
        ''' </summary>
        Public Shared Function GetVersionBestandChanges(ByVal ds As ISHDataSource, versiuonUID As String, versionHid As String, rkvFilter As List(Of String)) As DataTable
            Dim rkvFiltercmd As String = ""

            ' Each filter value becomes a prefix match joined with 'or'. Example: {"AB12","CD"}
            ' gives "and (left(BESTAND_RKV_ID,LEN('AB12')) like 'AB12%' or
            ' left(BESTAND_RKV_ID,LEN('CD')) like 'CD%')". A null or empty list gives an empty
            ' string and no filtering.
            If rkvFilter?.Count > 0 Then
                For Each rkvf In rkvFilter
                    Dim safeRkvf As String = Replace(rkvf, "'", "''")
                    rkvFiltercmd += String.Format("left(BESTAND_RKV_ID,LEN('{0}')) like '{1}%' or ", safeRkvf, safeRkvf)
                Next
                ' After Trim the text ends in "'AB12%' or". TrimEnd then strips the trailing 'r'
                ' and 'o' characters and stops at the space before them, and the second Trim
                ' removes that space.
                rkvFiltercmd = "and (" + rkvFiltercmd.Trim.TrimEnd("or".ToCharArray()).Trim + ")"
            End If

            ' The stock items first go into #tmp: they must begin with a property ID assigned to
            ' versionHid, and they get the BELEG_ID from BER_ID 3 in a version marked Bestand,
            ' exposed as BESTAND_FL_NUTZ_ID. The second SELECT inner-joins #tmp to the version
            ' areas on RKV_ID, so items on only one side do not show up here.
            Dim selectSql As String = String.Format("
									select b.*, bel.BELEG_ID BESTAND_FL_NUTZ_ID
										into #tmp
										from [RKV].[QRR_RKVI_ITEMS] b
										INNER join ISH_torranor.PIDX_ASSIGNS pas on b.BESTAND_RKV_ID like  pas.ID2 + '%'  and pas.XID = '{0}' and pas.ID1 = '{1}'
										left join 
											(	
												select bf.RKV_ID,bf.BELEG_ID from T_FM_BELEGFLAECHE bf
												inner join  T_FM_VERSION fmv on bf.VERS_ID = fmv.id and fmv.Bestand <> 0
												where bf.BER_ID = 3
											) bel on b.BESTAND_RKV_ID = bel.RKV_ID		
										where 1 = 1 {2}



										select 'S' ChangeState 
														,0							as CHANGE_OPTION
														,v.VERSION_UID				as VERSION_UID
														,v.VERSION_HID				as VERSION_HID
														,v.[UID]					as VERSION_TF_UID
														,v.HID						as VERSION_TF_HID
														,v.RKV_ID					as VERSION_TF_RKV_ID
														,v.TUERSNR					as VERSION_TUERSNR
														,v.NUTZUNG					as VERSION_NUTZUNG
														,v.FLAECHE					as VERSION_FLAECHE
														,v.BODENBELAG				as VERSION_BODENBELAG
														,v.FL_NUTZ_UID				as VERSION_FL_NUTZ_UID
														,v.FL_NUTZ_ID				as VERSION_FL_NUTZ_ID
														,v.BESCHRIFTUNG				as VERSION_BESCHRIFTUNG
														,v.OBERFLAECHENBELAG		as VERSION_OBERFLAECHENBELAG
														,b.*
														,'{3}'	as ROWCOLOR
														,''							as CHANGES
												from [ish_torranor].[QRR_TEILFLAECHEN_ITEMS] v
												inner join #tmp b on v.RKV_ID = b.BESTAND_RKV_ID
												where v.VERSION_UID = @versionUID
", FixedGUIDs.AssignType_Liegenschaftszuweisung, Replace(versionHid, "'", "''"), rkvFiltercmd, ChangesColors.Changed)

            ' Only the version UID goes in as a parameter. versionHid and the filter values are
            ' placed into the SQL text with their single quotes doubled.
            Return ds.RunQueryTimeOut(PrepareSql(selectSql), 100000,
                                      ds.GetNewParameter("@versionUID", versiuonUID))
        End Function
        ''' <summary>
        ''' Returns the 'BN' rows: stock items of the assigned properties that have no area with the
        ''' same RKV_ID in the version. They are marked 'Neu im Bestand' with the Missing colour.
        ''' </summary>
        Public Shared Function GetMissingVersionBestandChanges(ByVal ds As ISHDataSource, versiuonUID As String, versionHid As String, rkvFilter As List(Of String)) As DataTable
            Dim rkvFiltercmd As String = ""

            If rkvFilter?.Count > 0 Then
                For Each rkvf In rkvFilter
                    Dim safeRkvf As String = Replace(rkvf, "'", "''")
                    rkvFiltercmd += String.Format("left(BESTAND_RKV_ID,LEN('{0}')) like '{1}%' or ", safeRkvf, safeRkvf)
                Next
                rkvFiltercmd = "and (" + rkvFiltercmd.Trim.TrimEnd("or".ToCharArray()).Trim + ")"
            End If

            ' #tmptf holds the version's distinct non-empty RKV_IDs. Keeping out NULL matters
            ' because NOT IN against a set that contains NULL matches no row at all.
            Dim selectSql As String = String.Format("
										select bf.BELEG_ID,bf.RKV_ID 
										into #tmpbel
										from T_FM_BELEGFLAECHE bf
										inner join  T_FM_VERSION fmv on bf.VERS_ID = fmv.id and fmv.Bestand <> 0
										where bf.BER_ID = 3

										select distinct RKV_ID 
										into #tmptf
										from [ish_torranor].[QRR_TEILFLAECHEN_ITEMS]
										where VERSION_UID = @versionUID and isnull(RKV_ID,'') <> ''

										select 'BN' ChangeState 
												,0							as CHANGE_OPTION
												,b.*
												,bel.BELEG_ID				as BESTAND_FL_NUTZ_ID
												,'{0}'	as ROWCOLOR
												,'Neu im Bestand'			as CHANGES
										from [RKV].[QRR_RKVI_ITEMS] b
										INNER join ISH_torranor.PIDX_ASSIGNS pas on b.BESTAND_RKV_ID like  pas.ID2 + '%'  and pas.XID = '{1}' and pas.ID1 = '{2}'
										left join #tmpbel bel on b.BESTAND_RKV_ID = bel.RKV_ID
										where 
											b.BESTAND_RKV_ID not in 
											(
												select RKV_ID from #tmptf
											)
											{3}
									", ChangesColors.Missing, FixedGUIDs.AssignType_Liegenschaftszuweisung, Replace(versionHid, "'", "''"), rkvFiltercmd)

            ' The query returns only stock-side columns, so the VERSION_* columns of the 'S' shape
            ' are added afterwards.
            Dim dt As DataTable = ds.RunQueryTimeOut(PrepareSql(selectSql), 100000,
                                      ds.GetNewParameter("@versionUID", versiuonUID))

            ' VERSION_UID and VERSION_HID get the method's arguments as their DefaultValue. The
            ' other VERSION_* columns are left empty, since these rows have no version area.
            If dt IsNot Nothing Then
                Dim dcVerUid As New DataColumn("VERSION_UID", GetType(Guid))
                dcVerUid.DefaultValue = versiuonUID
                dt.Columns.Add(dcVerUid)

                Dim dcVerHid As New DataColumn("VERSION_HID", GetType(String))
                dcVerHid.DefaultValue = versionHid
                dt.Columns.Add(dcVerHid)

                dt.Columns.Add("VERSION_TF_UID", GetType(Guid))
                dt.Columns.Add("VERSION_TF_HID", GetType(String))
                dt.Columns.Add("VERSION_TF_RKV_ID", GetType(String))
                dt.Columns.Add("VERSION_TUERSNR", GetType(String))
                dt.Columns.Add("VERSION_NUTZUNG", GetType(String))
                dt.Columns.Add("VERSION_FLAECHE", GetType(Double))
                dt.Columns.Add("VERSION_BODENBELAG", GetType(String))
                dt.Columns.Add("VERSION_FL_NUTZ_UID", GetType(Guid))
                dt.Columns.Add("VERSION_FL_NUTZ_ID", GetType(String))
                dt.Columns.Add("VERSION_OBERFLAECHENBELAG", GetType(String))
                dt.Columns.Add("VERSION_BESCHRIFTUNG", GetType(String))
            End If

            Return dt
        End Function
        ''' <summary>
        ''' Returns the 'VN' rows: version areas whose RKV_ID matches no stock item of the assigned
        ''' properties. They are marked 'Neu in der Version' with the Added colour.
        ''' </summary>
        Public Shared Function GetNewVersionBestandChanges(ByVal ds As ISHDataSource, versiuonUID As String, versionHid As String, rkvFilter As List(Of String)) As DataTable
            Dim rkvFiltercmd As String = ""
            Dim vRkvFiltercmd As String = ""

            If rkvFilter?.Count > 0 Then
                For Each rkvf In rkvFilter
                    Dim safeRkvf As String = Replace(rkvf, "'", "''")
                    rkvFiltercmd += String.Format("left(BESTAND_RKV_ID,LEN('{0}')) like '{1}%' or ", safeRkvf, safeRkvf)
                Next
                rkvFiltercmd = "and (" + rkvFiltercmd.Trim.TrimEnd("or".ToCharArray()).Trim + ")"
                ' The same prefix filter is applied to the version side by renaming the column.
                ' Example: "left(BESTAND_RKV_ID,…)" becomes "left(RKV_ID,…)".
                vRkvFiltercmd = rkvFiltercmd.Replace("BESTAND_RKV_ID", "RKV_ID")
            End If


            ' @BestRkvIds collects the distinct stock IDs that pass the property link and the
            ' filter. It can hold no NULL, because a NULL BESTAND_RKV_ID never satisfies the LIKE
            ' join. Version areas with a NULL RKV_ID still drop out, because NOT IN on NULL is not
            ' true.
            Dim selectSql As String = String.Format("
								declare @BestRkvIds table (BESTAND_RKV_ID nvarchar(500))

								insert into @BestRkvIds (BESTAND_RKV_ID)
									select distinct BESTAND_RKV_ID from [RKV].[QRR_RKVI_ITEMS]
									INNER join ISH_torranor.PIDX_ASSIGNS pas on BESTAND_RKV_ID like  pas.ID2 + '%'  and pas.XID = '{0}' and pas.ID1 = '{1}'
									where 1 = 1 {2}

								select 'VN' ChangeState 
											,0							as CHANGE_OPTION
											,v.VERSION_UID				as VERSION_UID
											,v.VERSION_HID				as VERSION_HID
											,v.[UID]					as VERSION_TF_UID
											,v.HID						as VERSION_TF_HID
											,v.RKV_ID					as VERSION_TF_RKV_ID
											,v.TUERSNR					as VERSION_TUERSNR
											,v.NUTZUNG					as VERSION_NUTZUNG
											,v.FLAECHE					as VERSION_FLAECHE
											,v.BODENBELAG				as VERSION_BODENBELAG
											,v.FL_NUTZ_UID				as VERSION_FL_NUTZ_UID
											,v.FL_NUTZ_ID				as VERSION_FL_NUTZ_ID
											,v.BESCHRIFTUNG				as VERSION_BESCHRIFTUNG
											,v.OBERFLAECHENBELAG		as VERSION_OBERFLAECHENBELAG
											,'{3}'	as ROWCOLOR
											,'Neu in der Version'		as CHANGES						
											from [ish_torranor].[QRR_TEILFLAECHEN_ITEMS] v
									where v.VERSION_UID = @versionUID
											and (v.RKV_ID not in (select BESTAND_RKV_ID from @BestRkvIds))
											 {4}
", FixedGUIDs.AssignType_Liegenschaftszuweisung, Replace(versionHid, "'", "''"), rkvFiltercmd, ChangesColors.Added, vRkvFiltercmd)
            Dim dt As DataTable = ds.RunQueryTimeOut(PrepareSql(selectSql), 100000,
                                      ds.GetNewParameter("@versionUID", versiuonUID))

            ' Adds the BESTAND_* columns as empty columns, so these rows have the same stock-side
            ' column names as the 'S' result.
            If dt IsNot Nothing Then
                dt.Columns.Add("BESTAND_RKV_ID", GetType(String))
                dt.Columns.Add("BESTAND_TUERSNR", GetType(String))
                dt.Columns.Add("BESTAND_NUTZUNG", GetType(String))
                dt.Columns.Add("BESTAND_FLAECHE", GetType(Double))
                dt.Columns.Add("BESTAND_BODENBELAG", GetType(String))
                dt.Columns.Add("BESTAND_FL_NUTZ_ID", GetType(Integer))
                dt.Columns.Add("BESTAND_OBERFLAECHENBELAG", GetType(String))
                dt.Columns.Add("BESTAND_BESCHRIFTUNG", GetType(String))
            End If

            Return dt
        End Function

        ''' <summary>
        ''' Compares two versions: compVersionUid takes the stock role (BESTAND_* columns) and
        ''' versiuonUID the version role. It returns the 'S' rows whose RKV_ID occurs in both.
        ''' </summary>
        Public Shared Function GetVersionVersionChanges(ByVal ds As ISHDataSource, versiuonUID As String, compVersionUid As String, rkvFilter As List(Of String)) As DataTable
            Dim rkvFiltercmd As String = ""

            If rkvFilter?.Count > 0 Then
                For Each rkvf In rkvFilter
                    Dim safeRkvf As String = Replace(rkvf, "'", "''")
                    rkvFiltercmd += String.Format("left(RKV_ID,LEN('{0}')) like '{1}%' or ", safeRkvf, safeRkvf)
                Next
                rkvFiltercmd = "and (" + rkvFiltercmd.Trim.TrimEnd("or".ToCharArray()).Trim + ")"
            End If

            ' The filter is applied only when building #tmpBestand. The inner join on RKV_ID then
            ' limits the version side to the same IDs. Rows with an empty or NULL RKV_ID are left
            ' out on both sides.
            Dim selectSql As String = String.Format("
										select *
										into #tmpBestand
										from [ish_torranor].[QRR_TEILFLAECHEN_ITEMS] b		
										where b.VERSION_UID = @compversionUID and isnull(b.RKV_ID,'') <> ''
										{0}

										select 'S' ChangeState 
												,0							as CHANGE_OPTION
												,v.VERSION_UID	as VERSION_UID
												,v.VERSION_HID	as VERSION_HID
												,v.[UID]				as VERSION_TF_UID
												,v.HID					as VERSION_TF_HID
												,v.RKV_ID				as VERSION_TF_RKV_ID
												,b.RKV_ID				as BESTAND_RKV_ID
												,v.TUERSNR			as VERSION_TUERSNR
												,v.NUTZUNG			as VERSION_NUTZUNG
												,v.FLAECHE			as VERSION_FLAECHE
												,v.BODENBELAG		as VERSION_BODENBELAG
												,v.FL_NUTZ_UID	as VERSION_FL_NUTZ_UID
												,v.FL_NUTZ_ID		as VERSION_FL_NUTZ_ID
												,v.BESCHRIFTUNG				as VERSION_BESCHRIFTUNG
												,v.OBERFLAECHENBELAG				as VERSION_OBERFLAECHENBELAG
												,b.TUERSNR			as BESTAND_TUERSNR
												,b.NUTZUNG			as BESTAND_NUTZUNG
												,b.FLAECHE			as BESTAND_FLAECHE
												,b.BODENBELAG		as BESTAND_BODENBELAG
												,b.FL_NUTZ_ID		as BESTAND_FL_NUTZ_ID
												,'{1}'			as ROWCOLOR
												,''							as CHANGES
												,b.VERSION_UID	as BESTAND_UID
												,b.VERSION_HID	as BESTAND_HID
												,b.[UID]				as BESTAND_TF_UID
												,b.HID					as BESTAND_TF_HID
												,b.FL_NUTZ_UID	as BESTAND_FL_NUTZ_UID
												,b.BESCHRIFTUNG				as BESTAND_BESCHRIFTUNG
												,b.OBERFLAECHENBELAG				as BESTAND_OBERFLAECHENBELAG
										from [ish_torranor].[QRR_TEILFLAECHEN_ITEMS] v
										inner join #tmpBestand b on v.RKV_ID = b.RKV_ID
										where v.VERSION_UID = @versionUID and isnull(v.RKV_ID,'') <> ''
", rkvFiltercmd, ChangesColors.Changed)

            Return ds.RunQueryTimeOut(PrepareSql(selectSql), 100000,
                                      ds.GetNewParameter("@versionUID", versiuonUID),
                                      ds.GetNewParameter("@compversionUID", compVersionUid))
        End Function

        ''' <summary>
        ''' Returns the 'BN' rows between two versions: areas of the comparison version whose RKV_ID
        ''' is missing from versiuonUID.
        ''' </summary>
        Public Shared Function GetMissingVersionVersionChanges(ByVal ds As ISHDataSource, versiuonUID As String, versionHid As String, compVersionUid As String, rkvFilter As List(Of String)) As DataTable
            Dim rkvFiltercmd As String = ""

            If rkvFilter?.Count > 0 Then
                For Each rkvf In rkvFilter
                    Dim safeRkvf As String = Replace(rkvf, "'", "''")
                    rkvFiltercmd += String.Format("left(RKV_ID,LEN('{0}')) like '{1}%' or ", safeRkvf, safeRkvf)
                Next
                rkvFiltercmd = "and (" + rkvFiltercmd.Trim.TrimEnd("or".ToCharArray()).Trim + ")"
            End If

            ' The same filter text goes into both temp tables (placeholders 0 and 1). So "missing"
            ' is judged only among filtered IDs on both sides, and both sets exclude empty IDs,
            ' which keeps NOT IN free of NULLs.
            Dim selectSql As String = String.Format("
									select *
									into #tmpBestand
									from [ish_torranor].[QRR_TEILFLAECHEN_ITEMS] b		
									where b.VERSION_UID = @compversionUID and isnull(b.RKV_ID,'') <> ''
										{0}

									select *
									into #tmpVersion
									from [ish_torranor].[QRR_TEILFLAECHEN_ITEMS] v		
									where v.VERSION_UID = @versionUID and isnull(v.RKV_ID,'') <> ''
										{1}

										select 'BN' ChangeState 
												,0								as CHANGE_OPTION
												,b.RKV_ID					as BESTAND_RKV_ID
												,b.TUERSNR				as BESTAND_TUERSNR
												,b.NUTZUNG				as BESTAND_NUTZUNG
												,b.FLAECHE				as BESTAND_FLAECHE
												,b.BODENBELAG			as BESTAND_BODENBELAG
												,b.FL_NUTZ_ID		as BESTAND_FL_NUTZ_ID
												,'{2}'			as ROWCOLOR
												,'Neu im Bestand'	as CHANGES
												,b.VERSION_UID	as BESTAND_UID
												,b.VERSION_HID	as BESTAND_HID
												,b.[UID]				as BESTAND_TF_UID
												,b.HID					as BESTAND_TF_HID
												,b.FL_NUTZ_UID	as BESTAND_FL_NUTZ_UID
												,b.BESCHRIFTUNG				as BESTAND_BESCHRIFTUNG
												,b.OBERFLAECHENBELAG				as BESTAND_OBERFLAECHENBELAG
											from #tmpBestand b
											where b.RKV_ID not in (select distinct RKV_ID from #tmpVersion)",
            rkvFiltercmd, rkvFiltercmd, ChangesColors.Missing)

            Dim dt As DataTable = ds.RunQueryTimeOut(PrepareSql(selectSql), 100000,
                                           ds.GetNewParameter("@versionUID", versiuonUID),
                                           ds.GetNewParameter("@compversionUID", compVersionUid))

            ' As in GetMissingVersionBestandChanges, the VERSION_* columns are added as empty
            ' columns, with VERSION_UID and VERSION_HID defaulting to the arguments.
            If dt IsNot Nothing Then
                Dim dcVerUid As New DataColumn("VERSION_UID", GetType(Guid))
                dcVerUid.DefaultValue = versiuonUID
                dt.Columns.Add(dcVerUid)

                Dim dcVerHid As New DataColumn("VERSION_HID", GetType(String))
                dcVerHid.DefaultValue = versionHid
                dt.Columns.Add(dcVerHid)

                dt.Columns.Add("VERSION_TF_UID", GetType(Guid))
                dt.Columns.Add("VERSION_TF_HID", GetType(String))
                dt.Columns.Add("VERSION_TF_RKV_ID", GetType(String))
                dt.Columns.Add("VERSION_TUERSNR", GetType(String))
                dt.Columns.Add("VERSION_NUTZUNG", GetType(String))
                dt.Columns.Add("VERSION_FLAECHE", GetType(Double))
                dt.Columns.Add("VERSION_BODENBELAG", GetType(String))
                dt.Columns.Add("VERSION_FL_NUTZ_UID", GetType(Guid))
                dt.Columns.Add("VERSION_FL_NUTZ_ID", GetType(String))
                dt.Columns.Add("VERSION_OBERFLAECHENBELAG", GetType(String))
                dt.Columns.Add("VERSION_BESCHRIFTUNG", GetType(String))
            End If

            Return dt
        End Function

        ''' <summary>
        ''' Returns the 'VN' rows between two versions: areas of versiuonUID whose RKV_ID does not
        ''' occur in the comparison version, after the same filtering on both sides.
        ''' </summary>
        Public Shared Function GetNewVersionVersionChanges(ByVal ds As ISHDataSource, versiuonUID As String, compVersionUid As String, rkvFilter As List(Of String)) As DataTable
            Dim rkvFiltercmd As String = ""

            If rkvFilter?.Count > 0 Then
                For Each rkvf In rkvFilter
                    Dim safeRkvf As String = Replace(rkvf, "'", "''")
                    rkvFiltercmd += String.Format("left(RKV_ID,LEN('{0}')) like '{1}%' or ", safeRkvf, safeRkvf)
                Next
                rkvFiltercmd = "and (" + rkvFiltercmd.Trim.TrimEnd("or".ToCharArray()).Trim + ")"
            End If

            ' This matches GetMissingVersionVersionChanges with the roles swapped. The NOT IN now
            ' runs from #tmpVersion against #tmpBestand.
            Dim selectSql As String = String.Format("
									select *
									into #tmpBestand
									from [ish_torranor].[QRR_TEILFLAECHEN_ITEMS] b		
									where b.VERSION_UID = @compversionUID and isnull(b.RKV_ID,'') <> ''
									{0}

									select *
									into #tmpVersion
									from [ish_torranor].[QRR_TEILFLAECHEN_ITEMS] v		
									where v.VERSION_UID = @versionUID and isnull(v.RKV_ID,'') <> ''
									{1}

									select 'VN' ChangeState 
											,0							as CHANGE_OPTION
											,v.VERSION_UID	as VERSION_UID
											,v.VERSION_HID	as VERSION_HID
											,v.[UID]				as VERSION_TF_UID
											,v.HID					as VERSION_TF_HID
											,v.RKV_ID				as VERSION_TF_RKV_ID
											,v.TUERSNR			as VERSION_TUERSNR
											,v.NUTZUNG			as VERSION_NUTZUNG
											,v.FLAECHE			as VERSION_FLAECHE
											,v.BODENBELAG		as VERSION_BODENBELAG
											,v.FL_NUTZ_UID	as VERSION_FL_NUTZ_UID
											,v.FL_NUTZ_ID		as VERSION_FL_NUTZ_ID
											,'{2}'			as ROWCOLOR
											,'Neu in der Version'		as CHANGES
											,v.BESCHRIFTUNG				as VERSION_BESCHRIFTUNG
											,v.OBERFLAECHENBELAG				as VERSION_OBERFLAECHENBELAG
										from #tmpVersion v
										where v.RKV_ID not in (select distinct RKV_ID from #tmpBestand)
											",
    rkvFiltercmd, rkvFiltercmd, ChangesColors.Added)

            Dim dt As DataTable = ds.RunQueryTimeOut(PrepareSql(selectSql), 100000,
                                                     ds.GetNewParameter("@versionUID", versiuonUID),
                                                     ds.GetNewParameter("@compversionUID", compVersionUid))

            ' BESTAND_FL_NUTZ_ID is added as a String column here, while
            ' GetNewVersionBestandChanges adds it as an Integer column.
            If dt IsNot Nothing Then
                dt.Columns.Add("BESTAND_RKV_ID", GetType(String))
                dt.Columns.Add("BESTAND_TUERSNR", GetType(String))
                dt.Columns.Add("BESTAND_NUTZUNG", GetType(String))
                dt.Columns.Add("BESTAND_FLAECHE", GetType(Double))
                dt.Columns.Add("BESTAND_BODENBELAG", GetType(String))
                dt.Columns.Add("BESTAND_FL_NUTZ_ID", GetType(String))
                dt.Columns.Add("BESTAND_OBERFLAECHENBELAG", GetType(String))
                dt.Columns.Add("BESTAND_BESCHRIFTUNG", GetType(String))
            End If

            Return dt
        End Function

        ''' <summary>
        ''' Runs spFillRkviVersion with the target version HID and a property ID.
        ''' </summary>
        Public Shared Sub FillVersion(ByVal ds As ISHDataSource, versionHid As String, liegId As String)

            ds.ExcecuteProcedure(PrepareSql("@schema.[spFillRkviVersion]"),
                                 ds.GetNewParameter("@DestVersionHId", versionHid),
                                 ds.GetNewParameter("@liegID", liegId))

        End Sub

        Public Shared Sub ImportVersion(ByVal ds As ISHDataSource, versionHid As String, sourceHid As String)
            ds.ExcecuteProcedure(PrepareSql("@schema.[spImportRkviVersion]"),
                                    ds.GetNewParameter("@DestVersionHId", versionHid),
                                    ds.GetNewParameter("@SourceHid", sourceHid))
        End Sub

        ''' <summary>
        ''' Runs spCopyRkviVersion. Here the source HID is passed first, the reverse of the argument
        ''' order in ImportVersion.
        ''' </summary>
        Public Shared Sub CopyVersion(ByVal ds As ISHDataSource, sourceVersionHID As String, destVersionHid As String)
            ds.ExcecuteProcedure(PrepareSql("@schema.[spCopyRkviVersion]"),
                                    ds.GetNewParameter("@SourceVersionHID", sourceVersionHID),
                                    ds.GetNewParameter("@DestVersionHId", destVersionHid))
        End Sub

        ''' <summary>
        ''' Copies the current stock area data for rkvid onto the version area tfUid, then brings
        ''' the area's usage node (the "-MM_FLNUTZ" PIDX row) in line with flNutzUid and flNutzId.
        ''' </summary>
        Public Shared Sub UpdateTfFromBestand(ByVal ds As ISHDataSource, tfUid As Guid, rkvid As String, flNutzUid As Nullable(Of Guid), flNutzId As Integer, userId As Integer)
            Dim selectSql As String = "select * from rkv.T_ITEMS_AREA where RKV_ID = @rkvid and GEWERK_ID in(49, 120, 188) and END_DATE is null"
            ' The text has no @schema placeholder and is run without PrepareSql. Only undated rows
            ' of GEWERK_ID 49, 120 or 188 are read.
            Dim dt As DataTable = ds.RunQuery(selectSql,
                                               ds.GetNewParameter("@rkvid", rkvid))
            Dim im As New InsertUpateManager(ds, PrepareSql("@schema.OT_RKVI"))

            ' Every value comes from Rows(0). With no match this throws before anything is
            ' written, and with several matches the first row returned is used, since there is no
            ' ORDER BY.
            im.AddDataParameter("ITEM_ID", dt.Rows(0)("ID"))
            im.AddDataParameter("AREA_GEWERK_ID", dt.Rows(0)("GEWERK_ID"))
            im.AddDataParameter("CONFIG_ID", dt.Rows(0)("CONFIG_ID"))
            im.AddDataParameter("AREA_RKV_ID", dt.Rows(0)("RKV_ID"))
            im.AddDataParameter("DWG_NAME", dt.Rows(0)("DWG_NAME"))
            im.AddDataParameter("HANDLE", dt.Rows(0)("HANDLE"))
            im.AddDataParameter("LAYERNAME", dt.Rows(0)("LAYERNAME"))
            im.AddDataParameter("UPDATE_DATE", dt.Rows(0)("UPDATE_DATE"))
            im.AddDataParameter("UPDATE_TIME", dt.Rows(0)("UPDATE_TIME"))
            im.AddDataParameter("UPDATE_USER", dt.Rows(0)("UPDATE_USER"))
            im.AddDataParameter("END_DATE", dt.Rows(0)("END_DATE"))
            im.AddDataParameter("AREA_X1", dt.Rows(0)("AREA_X1"))
            im.AddDataParameter("AREA_X2", dt.Rows(0)("AREA_X2"))
            im.AddDataParameter("AREA_Y1", dt.Rows(0)("AREA_Y1"))
            im.AddDataParameter("AREA_Y2", dt.Rows(0)("AREA_Y2"))
            im.AddDataParameter("ATTRIBUTES", dt.Rows(0)("ATTRIBUTES"))
            im.AddDataParameter("AREA", dt.Rows(0)("AREA"))
            im.AddDataParameter("FMS_EDIT", dt.Rows(0)("FMS_EDIT"))
            im.AddDataParameter("RKV_EDIT", dt.Rows(0)("RKV_EDIT"))
            im.AddDataParameter("METADATA", dt.Rows(0)("METADATA"))

            ' The update targets only the OT_RKVI row of tfUid. Its PIDX row is not touched here.
            im.AddWhereParameter("UID", tfUid)

            im.PerformUpdate()

            ' Nothing further is done when flNutzId ≤ 0 and there is no usage node UID. A known
            ' node is updated in place. Otherwise a new node is created.
            If flNutzId > 0 OrElse flNutzUid.HasValue Then
                ' SERIALNR2 receives flNutzId, or NULL when it is 0 or less, so passing 0 with a
                ' node UID clears the stored usage.
                If flNutzUid.HasValue Then
                    Dim im2 = New InsertUpateManager(ds, PrepareSql("@schema.PIDX"))
                    im2.AddDataParameter("SERIALNR2", If(flNutzId > 0, flNutzId, DBNull.Value))
                    im2.AddWhereParameter("UID", flNutzUid)
                    im2.PerformUpdate()
                Else
                    ' This branch runs only when flNutzId > 0, so the SERIALNR2 expression below
                    ' always yields flNutzId. Example: with area HID "X" the node HID is
                    ' "X-MM_FLNUTZ".
                    Dim soureceTf = DataElements.SelectElement(ds, tfUid.ToString, "")
                    Dim nutzHid = soureceTf.HID.ToString + "-MM_FLNUTZ"
                    ' Before the insert, rows below the area whose HID starts with the node HID
                    ' and which sit deeper than the area are deleted, so old usage nodes are not
                    ' left next to the new one.
                    selectSql = "delete from ISH_torranor.PIDX where HID like @hid + '%' and INTEND > @intend"
                    ds.ExcecuteNonQuery(PrepareSql(selectSql),
                                         ds.GetNewParameter("@hid", nutzHid),
                                         ds.GetNewParameter("@intend", soureceTf.Intend))
                    ' The new node is a STATE 10 Merkmal-type row at INTEND 4 named
                    ' "Flächennutzung", with the given user and the current time set as both
                    ' creator and last changer.
                    im = New InsertUpateManager(ds, PrepareSql("@schema.PIDX"))
                    im.AddDataParameter("HID", nutzHid)
                    im.AddDataParameter("HID_TYPEID", 1)
                    im.AddDataParameter("STATE", 10)
                    im.AddDataParameter("CHILDS", 0)
                    im.AddDataParameter("INTEND", 4)
                    im.AddDataParameter("NAME", "Flächennutzung")
                    im.AddDataParameter("CHUID", userId)
                    im.AddDataParameter("CRUID", userId)
                    im.AddDataParameter("CHDAT", Now)
                    im.AddDataParameter("CRDAT", Now)
                    im.AddDataParameter("TYPE_UID", FixedGUIDs.RKVI_TypeID_Merkmal)
                    im.AddDataParameter("SERIALNR2", If(flNutzId > 0, flNutzId, DBNull.Value))
                    im.PerformInsert()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Copies a version area (sourceTfUid) onto the target tfUid, both in OT_RKVI and in PIDX,
        ''' and then gives the target's usage node the source's usage value.
        ''' </summary>
        Public Shared Sub UpdateTfFromVersion(ByVal ds As ISHDataSource, tfUid As Guid, flnutzUid As Guid, sourceTfUid As Guid, sourceFlnutzUid As Guid, sourceFlNutzId As Integer, userId As Integer)
            'update ot
            Dim selectSql As String = "select * from @schema.OT_RKVI  where UID = @uid"
            Dim dt As DataTable = ds.RunQuery(PrepareSql(selectSql),
                                               ds.GetNewParameter("@uid", sourceTfUid))
            ' These columns are skipped on both copies, so the target keeps its own UID, HID,
            ' child count, creation and change audit data, and predecessor. Matching is done in
            ' lower case, so column-name case does not matter.
            Dim ignoredCols As New HashSet(Of String) From {"uid", "hid", "childs", "chuid", "cruid", "chdat", "crdat", "predecessor"}
            Dim im As New InsertUpateManager(ds, PrepareSql("@schema.OT_RKVI"))

            ' Every other column of the source row is copied, including NULLs. The source row must
            ' exist, otherwise Rows(0) throws.
            For Each col As DataColumn In dt.Columns
                If Not ignoredCols.Contains(col.ColumnName.ToLower) Then
                    im.AddDataParameter(col.ColumnName, dt.Rows(0)(col.ColumnName))
                End If
            Next

            im.AddWhereParameter("UID", tfUid)
            im.PerformUpdate()

            'update t
            selectSql = "select * from @schema.PIDX  where UID = @uid"
            ' The same copy is repeated on PIDX with the same skip list, so the target keeps its
            ' place in the hierarchy while getting the source's other fields.
            dt = ds.RunQuery(PrepareSql(selectSql),
                                               ds.GetNewParameter("@uid", sourceTfUid))
            im = New InsertUpateManager(ds, PrepareSql("@schema.PIDX"))

            For Each col As DataColumn In dt.Columns
                If Not ignoredCols.Contains(col.ColumnName.ToLower) Then
                    im.AddDataParameter(col.ColumnName, dt.Rows(0)(col.ColumnName))
                End If
            Next

            im.AddWhereParameter("UID", tfUid)
            im.PerformUpdate()

            ' For a Guid, comparing with Nothing means comparing with Guid.Empty. Example: if the
            ' source has a node and the target has none, a new node is created. If the target has
            ' a node and the source has none, the target's SERIALNR2 is set from sourceFlNutzId,
            ' which is NULL when that value is 0 or less.
            If sourceFlnutzUid <> Nothing OrElse flnutzUid <> Nothing Then
                ' Uses the same delete-then-insert sequence as UpdateTfFromBestand. Here SERIALNR2
                ' comes from sourceFlNutzId and can be NULL, because this branch can also be
                ' reached with a value of 0.
                If flnutzUid = Nothing Then
                    Dim soureceTf = DataElements.SelectElement(ds, tfUid.ToString, "")
                    Dim nutzHid = soureceTf.HID.ToString + "-MM_FLNUTZ"
                    selectSql = "delete from ISH_torranor.PIDX where HID like @hid + '%' and INTEND > @intend"
                    ds.ExcecuteNonQuery(PrepareSql(selectSql),
                                         ds.GetNewParameter("@hid", nutzHid),
                                         ds.GetNewParameter("@intend", soureceTf.Intend))
                    im = New InsertUpateManager(ds, PrepareSql("@schema.PIDX"))
                    im.AddDataParameter("HID", nutzHid)
                    im.AddDataParameter("HID_TYPEID", 1)
                    im.AddDataParameter("STATE", 10)
                    im.AddDataParameter("CHILDS", 0)
                    im.AddDataParameter("INTEND", 4)
                    im.AddDataParameter("NAME", "Flächennutzung")
                    im.AddDataParameter("CHUID", userId)
                    im.AddDataParameter("CRUID", userId)
                    im.AddDataParameter("CHDAT", Now)
                    im.AddDataParameter("CRDAT", Now)
                    im.AddDataParameter("TYPE_UID", FixedGUIDs.RKVI_TypeID_Merkmal)
                    im.AddDataParameter("SERIALNR2", If(sourceFlNutzId > 0, sourceFlNutzId, DBNull.Value))
                    im.PerformInsert()
                Else
                    ' The target already has a usage node, so only its SERIALNR2 is overwritten.
                    im = New InsertUpateManager(ds, PrepareSql("@schema.PIDX"))
                    im.AddDataParameter("SERIALNR2", If(sourceFlNutzId > 0, sourceFlNutzId, DBNull.Value))
                    im.AddWhereParameter("UID", flnutzUid)
                    im.PerformUpdate()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Removes one assignment by its Guid UID. Unlike the String overload, this one leaves the
        ''' rows in OT_RKVI_ASSIGN_VALUES in place.
        ''' </summary>
        Public Shared Sub DeleteAssign(ByVal ds As ISHDataSource, uid As Guid)

            Dim selSql As String = "DELETE FROM @schema.OT_RKVI_ASSIGN WHERE UID=@uid "
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@uid", uid))
        End Sub

        ''' <summary>
        ''' Removes every assignment of one area and key in a version, whatever the ID2. The values
        ''' table is not cleared.
        ''' </summary>
        Public Shared Sub DeleteAllAssign(ByVal ds As ISHDataSource, versionUid As Guid, tfUid As Guid, assignKey As Guid)

            Dim selSql As String = "DELETE FROM @schema.OT_RKVI_ASSIGN WHERE VERSIONUID=@vuid and TFUID=@tfuid and ASSIGNKEY=@akey"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@vuid", versionUid),
                        ds.GetNewParameter("@tfuid", tfUid),
                        ds.GetNewParameter("@akey", assignKey))
        End Sub

        ''' <summary>
        ''' Removes only the assignments with this exact ID2. The values table is not cleared.
        ''' </summary>
        Public Shared Sub DeleteAssign(ByVal ds As ISHDataSource, versionUid As Guid, tfUid As Guid, assignKey As Guid, id2 As String)

            Dim selSql As String = "DELETE FROM @schema.OT_RKVI_ASSIGN WHERE VERSIONUID=@vuid and TFUID=@tfuid and ASSIGNKEY=@akey and ID2=@id2"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@vuid", versionUid),
                        ds.GetNewParameter("@tfuid", tfUid),
                        ds.GetNewParameter("@akey", assignKey),
                        ds.GetNewParameter("@id2", id2))
        End Sub

        ''' <summary>
        ''' The String overload is the only delete that also removes the assignment's values.
        ''' </summary>
        Public Shared Sub DeleteAssign(ByVal ds As ISHDataSource, assignUid As String)

            Dim selSql As String = "DELETE FROM @schema.OT_RKVI_ASSIGN WHERE UID=@auid"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@auid", assignUid))

            ' The values are deleted after their parent row, with the same UID string, so both
            ' statements use the one parameter name.
            selSql = "DELETE FROM @schema.OT_RKVI_ASSIGN_VALUES WHERE ASSIGN_UID=@auid"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@auid", assignUid))
        End Sub


        ''' <summary>
        ''' Soft-deletes a property's items in a version by setting STATE 30. STATE = 10 readers
        ''' such as GetItems and GetItem then skip them.
        ''' </summary>
        Public Shared Sub DeleteLiegFromVersion(ByVal ds As ISHDataSource, versionHid As String, liegId As String)

            ' '-%' after the version HID matches only rows below the version, never the version
            ' row itself. RKV_ID must start with liegId.
            Dim selSql As String = "update @schema.pidx set [STATE] = 30 where HID like @hid + '-%' and RKV_ID like @liegID + '%'"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@hid", versionHid),
                        ds.GetNewParameter("@liegID", liegId))
        End Sub

        ''' <summary>
        ''' Stores a rental percentage under the key "Miete_TF_Prozent" through
        ''' InsertAssignValuesFloat.
        ''' </summary>
        Public Shared Sub InsertMietePercentAssign(ByVal ds As ISHDataSource, assignUid As String, value As Double)
            InsertAssignValuesFloat(ds, assignUid, "Miete_TF_Prozent", value)
        End Sub

        ''' <summary>
        ''' Deleting any existing value with the same assignment and key first means each call
        ''' replaces the value instead of adding a second row. The insert fills only WERT_STRING.
        ''' </summary>
        Public Shared Sub InsertAssignValuesString(ByVal ds As ISHDataSource, assignUid As String, key As String, value As String)

            Dim selSql As String = "delete from @schema.[OT_RKVI_ASSIGN_VALUES] where ASSIGN_UID = @asid and SCHLUESSEL = @key"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@asid", assignUid),
                        ds.GetNewParameter("@key", key))
            Dim im As New InsertUpateManager(ds, PrepareSql("@schema.OT_RKVI_ASSIGN_VALUES"))
            im.AddDataParameter("ASSIGN_UID", assignUid)
            im.AddDataParameter("SCHLUESSEL", key)
            im.AddDataParameter("WERT_STRING", value)

            im.PerformInsert()

        End Sub
        ''' <summary>
        ''' Same replace step as InsertAssignValuesString, but the value goes into WERT_FLOAT.
        ''' </summary>
        Public Shared Sub InsertAssignValuesFloat(ByVal ds As ISHDataSource, assignUid As String, key As String, value As Double)

            Dim selSql As String = "delete from @schema.[OT_RKVI_ASSIGN_VALUES] where ASSIGN_UID = @asid and SCHLUESSEL = @key"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@asid", assignUid),
                        ds.GetNewParameter("@key", key))
            Dim im As New InsertUpateManager(ds, PrepareSql("@schema.OT_RKVI_ASSIGN_VALUES"))
            im.AddDataParameter("ASSIGN_UID", assignUid)
            im.AddDataParameter("SCHLUESSEL", key)
            im.AddDataParameter("WERT_FLOAT", value)

            im.PerformInsert()

        End Sub

        ''' <summary>
        ''' Same replace step, storing the value in WERT_GUID.
        ''' </summary>
        Public Shared Sub InsertAssignValuesGUID(ByVal ds As ISHDataSource, assignUid As String, key As String, value As Guid)

            Dim selSql As String = "delete from @schema.[OT_RKVI_ASSIGN_VALUES] where ASSIGN_UID = @asid and SCHLUESSEL = @key"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@asid", assignUid),
                        ds.GetNewParameter("@key", key))
            Dim im As New InsertUpateManager(ds, PrepareSql("@schema.OT_RKVI_ASSIGN_VALUES"))
            im.AddDataParameter("ASSIGN_UID", assignUid)
            im.AddDataParameter("SCHLUESSEL", key)
            im.AddDataParameter("WERT_GUID", value)

            im.PerformInsert()

        End Sub

        ''' <summary>
        ''' Same replace step, storing the value in WERT_INT.
        ''' </summary>
        Public Shared Sub InsertAssignValuesInt(ByVal ds As ISHDataSource, assignUid As String, key As String, value As Integer)

            Dim selSql As String = "delete from @schema.[OT_RKVI_ASSIGN_VALUES] where ASSIGN_UID = @asid and SCHLUESSEL = @key"
            ds.RunQuery(PrepareSql(selSql),
                        ds.GetNewParameter("@asid", assignUid),
                        ds.GetNewParameter("@key", key))
            Dim im As New InsertUpateManager(ds, PrepareSql("@schema.OT_RKVI_ASSIGN_VALUES"))
            im.AddDataParameter("ASSIGN_UID", assignUid)
            im.AddDataParameter("SCHLUESSEL", key)
            im.AddDataParameter("WERT_INT", value)

            im.PerformInsert()

        End Sub

        ''' <summary>
        ''' Splits each row's attribute text into column pairs: ATT_NAME_&lt;name&gt;&lt;suffix&gt;
        ''' holds the name and ATT_VALUE_&lt;name&gt;&lt;suffix&gt; the value. Columns are created
        ''' as they are found, so a row without a given attribute keeps DBNull in that pair.
        ''' </summary>
        Public Shared Sub AttributesToTable(ByRef itemsDt As DataTable, attColName As String, attColumnSuffix As String)
            If itemsDt?.Rows.Count > 0 Then
                For Each row As DataRow In itemsDt.Rows
                    ' The separator is the two characters backslash and 'n', not a line break,
                    ' because VB strings do not process escape sequences. Empty pieces, such as
                    ' the one before a leading separator, are dropped.
                    Dim items = row(attColName).ToString.Split(New String() {"\n"}, StringSplitOptions.RemoveEmptyEntries)
                    ' Without a GEWERK_ID column the row is treated as GEWERK 0, so the door-sign
                    ' renaming below never applies.
                    Dim gewerkID As String = If(row.Table.Columns.Contains("GEWERK_ID"),
                                             row("GEWERK_ID").ToString, 0)
                    For Each att In items
                        If att.Contains(":") AndAlso att <> ":" Then
                            ' Everything after the first colon is the value: "B:x:y" gives value
                            ' "x:y". Entries without a colon, and a lone ":", are skipped.
                            Dim vals = att.Split(New Char() {":"c}, 2)
                            Dim attName = vals(0)
                            Dim attValue = vals(1)
                            ' For GEWERK_ID 188 or 120, an attribute named "nummer" in any letter
                            ' case is stored as TUERSCHILDNUMMER. AttributesFromTable writes it
                            ' back as NUMMER.
                            If attName.ToLower = "nummer" AndAlso
                               {188, 120}.Contains(gewerkID) Then
                                attName = "TUERSCHILDNUMMER"
                            End If

                            ' Example: "\nFARBE:rot\n" with suffix "_B" gives the column
                            ' ATT_NAME_FARBE_B holding "FARBE" and ATT_VALUE_FARBE_B holding
                            ' "rot". Both columns get the plain attribute name as their caption.
                            Dim attNameColName = AttNameColStart + attName + attColumnSuffix
                            Dim attValueColName = AttValueColStart + attName + attColumnSuffix

                            ' The check keeps a second row with the same attribute from adding a
                            ' duplicate column, which would throw.
                            If Not itemsDt.Columns.Contains(attNameColName) Then
                                itemsDt.Columns.Add(attNameColName, GetType(String)).Caption = attName
                            End If

                            If Not itemsDt.Columns.Contains(attValueColName) Then
                                itemsDt.Columns.Add(attValueColName, GetType(String)).Caption = attName
                            End If

                            row(attNameColName) = attName
                            row(attValueColName) = attValue
                        End If
                    Next
                Next
                ' Marks all rows unchanged, so the filled-in attribute cells do not count as
                ' edits. After this, only changes made later show up in the row states.
                itemsDt.AcceptChanges()
            End If
        End Sub
        ''' <summary>
        ''' Rebuilds ATTRIBUTES from the ATT_NAME_ and ATT_VALUE_ column pairs, using the same
        ''' separator format that AttributesToTable reads. The table must have an ATTRIBUTES column.
        ''' </summary>
        Public Shared Sub AttributesFromTable(ByRef itemsDt As DataTable)
            If itemsDt?.Rows.Count > 0 Then
                Dim attMap As New Dictionary(Of String, String)
                For Each col As DataColumn In itemsDt.Columns
                    ' A name column is used only when a matching ATT_VALUE_ column exists, so an
                    ' incomplete pair is ignored. Map keys are upper-cased column names.
                    If col.ColumnName Like "ATT_NAME_*" AndAlso Not attMap.ContainsKey(col.ColumnName) Then
                        Dim attValueCol = col.ColumnName.Replace(AttNameColStart, AttValueColStart)
                        If itemsDt.Columns.Contains(attValueCol) Then
                            attMap.Add(col.ColumnName.ToUpper, attValueCol)
                        End If
                    End If
                Next
                For Each row As DataRow In itemsDt.Rows
                    ' Deleted rows are skipped, because reading their fields would throw.
                    If row.RowState <> DataRowState.Deleted Then
                        Dim gewerkID As String = If(itemsDt.Columns.Contains("GEWERK_ID"),
                                                 row("GEWERK_ID").ToString, "0")
                        Dim sb = New Text.StringBuilder
                        Dim addedCols As New HashSet(Of String)
                        ' For GEWERK 188 or 120 the door-sign number is written first, under the
                        ' name NUMMER, and marked done so the loop below does not write it again.
                        ' The key has no suffix, so this matches only columns made with an empty
                        ' suffix.
                        If {188, 120}.Contains(gewerkID) Then
                            If attMap.ContainsKey("ATT_NAME_TUERSCHILDNUMMER") Then
                                sb.Append(String.Format("\nNUMMER:{0}", row(attMap("ATT_NAME_TUERSCHILDNUMMER")).ToString))
                                addedCols.Add("ATT_NAME_TUERSCHILDNUMMER")
                            End If
                        End If

                        ' Uses the text in the name cell, not the column name, as the attribute
                        ' name. A pair whose name cell is empty or DBNull is left out, so clearing
                        ' the name removes the attribute.
                        For Each att In attMap
                            If Not addedCols.Contains(att.Key) AndAlso row(att.Key).ToString <> String.Empty Then
                                sb.Append(String.Format("\n{0}:{1}", row(att.Key).ToString, row(att.Value).ToString))
                            End If
                        Next
                        ' Example: FARBE="rot" gives "\nFARBE:rot\n". The closing separator is
                        ' always appended, so a row with no attributes becomes "\n".
                        sb.Append("\n")
                        row("ATTRIBUTES") = sb.ToString
                    End If
                Next
            End If
        End Sub


        ''' <summary>
        ''' Read-only lookups for area norms, usage categories and usages. Only GetNorm reads from
        ''' PIDX.
        ''' </summary>
        Public Class Flaeche

            ''' <summary>
            ''' Returns SERIALNR2 of the PIDX row with this exact HID, with NULL read as 0.
            ''' SERIALNR2 is the column the usage-node code writes.
            ''' </summary>
            Public Shared Function GetNorm(ByVal ds As ISHDataSource, hid As String) As Integer

                Dim selSql As String = "select isnull(SERIALNR2,0) from @schema.pidx where HID = @hid"
                Return ds.GetValue(PrepareSql(selSql),
                                   ds.GetNewParameter("@hid", hid))
            End Function

            ''' <summary>
            ''' Returns all norms ordered by their text, including the defaultNorm flag.
            ''' </summary>
            Public Shared Function GetNormen(ByVal ds As ISHDataSource) As DataTable

                Dim selSql As String = "SELECT FLNORM_ID,FLNORM_TEXT,defaultNorm FROM T_FLNORM order by FLNORM_TEXT"

                Return ds.RunQuery(selSql)
            End Function

            ''' <summary>
            ''' A normID of -1 returns the categories of every norm. CMBTEXT joins the text and the
            ''' ID, for example "Büro (B1)".
            ''' </summary>
            Public Shared Function GetdNutzKats(ByVal ds As ISHDataSource, normID As Integer) As DataTable
                Return ds.RunQuery("SELECT FLNUTZKAT_NORM,FLNUTZKAT_ID,FLNUTZKAT_TEXT, FLNUTZKAT_TEXT + ' (' + FLNUTZKAT_ID + ')' as CMBTEXT  FROM T_FLNUTZKAT WHERE (FLNUTZKAT_NORM=@nrom or @nrom = -1) ORDER BY FLNUTZKAT_TEXT",
                                   ds.GetNewParameter("@nrom", normID))
            End Function


            ''' <summary>
            '''     Diese Funktion gibt eine Liste mit den Daten aus den Flächennutzungen zurück.
            ''' </summary>
            Public Shared Function GetNutzungen(ByVal ds As ISHDataSource, normId As Integer, kat As String) As DataTable

                Dim selDT As DataTable = Nothing

                Dim selSql As String = ""

                ' Filters by category and norm together. Passing -1 for both returns every usage,
                ' while -1 for only one of them matches no rows.
                selSql = "SELECT * FROM T_FLNUTZ WHERE (FLNUTZ_KAT = @kat AND FLNORM_ID = @norm) or (@kat = -1 and @norm = -1) ORDER BY FLNUTZ_TEXT"

                selDT = ds.RunQuery(selSql,
                                   ds.GetNewParameter("@norm", normId),
                                   ds.GetNewParameter("@kat", kat))

                If selDT IsNot Nothing Then
                    If selDT.Columns.Contains("Flnorm_og") Then
                        ' ColBezLang is an expression column that the DataTable computes. If the
                        ' norm-level columns exist it reads "text (og.ug)", for example "Büro
                        ' (2.1)". Otherwise it is just FLNUTZ_TEXT.
                        selDT.Columns.Add("ColBezLang", GetType(String), "flnutz_text +' ('+ Flnorm_og+ '.' + Flnorm_ug + ')'")
                    Else
                        selDT.Columns.Add("ColBezLang", GetType(String), "FLNUTZ_TEXT")
                    End If
                End If

                Return selDT

            End Function

            ''' <summary>
            ''' Returns the first usage that matches both IDs, or Nothing when there is none or the
            ''' query gives no table.
            ''' </summary>
            Public Shared Function GetNutzung(ByVal ds As ISHDataSource, normId As Integer, nutzId As String) As DataRow

                Dim selDt = ds.RunQuery("SELECT * FROM T_FLNUTZ where FLNUTZ_ID = @fid and FLNORM_ID = @nid",
                                        ds.GetNewParameter("@nid", normId),
                                        ds.GetNewParameter("@fid", nutzId))

                If selDt?.Rows.Count > 0 Then
                    Return selDt.Rows(0)
                Else
                    Return Nothing
                End If
            End Function

        End Class

    End Class



End Namespace
