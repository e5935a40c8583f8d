' Loads template entries from PIDX as PIDXTemplateEntry objects, which form a tree through their
' HID strings. Root HIDs start with "@", a child's HID is its parent's HID followed by "-", and
' INTEND holds the depth. Roots are filtered by their app-space assignment in SEC_ASSIGN. Children
' are then fetched one level at a time from a parent, and type lookups cover every entry under an
' assigned entry.
Imports System.Data.Common
Imports ISH.XMLStructure

''' <summary>
''' Template Data Class
''' </summary>
''' <remarks></remarks>
Public Class DataTemplates
    Inherits Data


    ''' <summary>
    ''' Wählt alle Template Wurzelelemente aus
    ''' </summary>
    ''' <param name="ds">ISHDataSource Objekt</param>
    ''' <returns>Liste mit allen Top-Level Template Elementen des Benutzers</returns>
    ''' <remarks></remarks>
    Public Shared Function SelectTemplateRootElements(ds As ISHDataSource, appSpaceUid As Guid) As List(Of PIDXTemplateEntry)
        Dim list As New List(Of PIDXTemplateEntry)
        ' The command runs directly on ds.Connection, so that connection must already be open.
        ' Each row is built through FromReader with no parent.
        Dim cmd As DbCommand = ds.Connection.CreateCommand
        cmd.CommandText = "SELECT PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT] FROM @schema.PIDX" & vbCrLf
        ' Assignment rows are compared against Lower(PIDX.UID), so ID1 holds UIDs as lowercase
        ' text. ID2 is compared with appSpaceUid.ToString, which is lowercase for a Guid.
        cmd.CommandText &= "INNER JOIN (SELECT * FROM @schema.SEC_ASSIGN AS SEC WHERE XID=" & SecAssignEnum.TemplateUid_Appspace & ") AS SEC ON Lower(PIDX.UID)=SEC.ID1" & vbCrLf
        cmd.CommandText &= "WHERE HID like '@%' AND INTEND=0 AND SEC.ID2='" & appSpaceUid.ToString & "'"
        cmd.CommandText &= "ORDER BY PIDX.NAME"
        cmd.CommandText = PrepareSql(cmd.CommandText)
        ' This replacement runs after PrepareSql. The select list has [NAME] only once and
        ' unprefixed, so the rows carry both a NAMEWE column and a NAME column.
        cmd.CommandText = cmd.CommandText.Replace("[NAME]", "[NAME] AS NAMEWE, [NAME]")
        Using reader As DbDataReader = cmd.ExecuteReader
            While reader.Read
                Dim newData = PIDXEntry.FromReader(Of PIDXTemplateEntry)(reader, Nothing)
                list.Add(newData)
            End While
        End Using

        Return list
    End Function

    ''' <summary>
    ''' Ruft alle Template Elemente auf einer bestimmten PIDX-Child-Ebene in Bezug auf einen Parent ab.
    ''' </summary>
    ''' <param name="ds">ISHDataSource Objekt</param>
    ''' <param name="parent">Parent Entry</param>
    ''' <returns>Liste der Templates auf der abgefragten Ebene</returns>
    ''' <remarks></remarks>
    Public Shared Function SelectTemplateElements(ds As ISHDataSource, parent As PIDXTemplateEntry) As List(Of PIDXTemplateEntry)
        Dim result As New List(Of PIDXTemplateEntry)
        ' Children are the rows one level deeper whose HID starts with the parent's HID and a
        ' hyphen. For a parent with HID "@5" and Intend 0, this selects HID like '@5-%' with
        ' INTEND=1, which leaves out grandchildren at INTEND 2. No app-space filter is applied
        ' here.
        Dim sSql = PrepareSql("SELECT PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT] FROM @schema.PIDX WHERE HID like '" & parent.HID.ToString & "-%' AND INTEND=" & parent.Intend + 1 & " ORDER BY PIDX.NAME")
        sSql = sSql.Replace("[NAME]", "[NAME] AS NAMEWE, [NAME]")
        Dim dt As DataTable = ds.RunQuery(sSql)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                ' Unlike the root and type queries, each child receives parent as its parent
                ' reference.
                Dim item As PIDXTemplateEntry = PIDXEntry.FromRow(Of PIDXTemplateEntry)(row, parent)
                result.Add(item)
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Retrieves a hierarchy of the Templatestructure.
    ''' </summary>
    ''' <param name="ds">An instance of <see cref="ISHDataSource"/> to retrieve the data from</param>
    ''' <param name="typeUid">The Uid of the type for which to retrieve all templates with any hierarchy.</param>
    ''' <returns>A list of the templates fitting the <paramref name="typeUid"/></returns>
    ''' <remarks></remarks>
    Public Shared Function SelectTemplatesForType(ds As ISHDataSource, typeUid As Guid, appSpaceUid As Guid) As List(Of PIDXTemplateEntry)
        Dim result As New List(Of PIDXTemplateEntry)
        Dim sSql As String = ""

        sSql = "SELECT PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT] FROM @schema.PIDX" & vbCrLf
        sSql &= "INNER JOIN" & vbCrLf
        sSql &= "(" & vbCrLf
        ' The inner query collects the HIDs of entries assigned to the app space. The outer join
        ' keeps each PIDX entry whose HID starts with one of those HIDs, so an assigned entry and
        ' its subtree remain before TYPE_UID narrows them.
        sSql &= "SELECT P.HID FROM ISH_TORRANOR.SEC_ASSIGN AS SEC " & vbCrLf
        sSql &= "INNER JOIN ISH_TORRANOR.PIDX as P on sec.Id1 = lower(p.UID)" & vbCrLf
        sSql &= "WHERE SEC.XID=7 AND SEC.ID2=lower(@appspaceid)" & vbCrLf
        sSql &= ") AS SEC ON PIDX.HID like SEC.HID + '%'" & vbCrLf
        sSql &= "WHERE PIDX.HID like '@%' AND TYPE_UID=@typeuid" & vbCrLf
        sSql &= "ORDER BY PIDX.NAME" & vbCrLf
        sSql = PrepareSql(sSql)
        sSql = sSql.Replace("[NAME]", "[NAME] AS NAMEWE, [NAME]")

        Dim dt As DataTable = ds.RunQuery(sSql, ds.GetNewParameter("@typeuid", typeUid),
                                          ds.GetNewParameter("@appspaceid", appSpaceUid))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                Dim item As PIDXTemplateEntry = PIDXEntry.FromRow(Of PIDXTemplateEntry)(row, Nothing)
                result.Add(item)
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Gets Template references that are stored as MDG Elements
    ''' </summary>
    ''' <param name="ds">ISHDataSource Object</param>
    ''' <returns>Liste mit referenced WE</returns>
    ''' <remarks></remarks>
    Public Shared Function SelectRefTemplateUidsWithReferenceAsMgdElement(ds As ISHDataSource) As HashSet(Of Guid)
        ' String.Format fills {0} and {1} below, so any literal brace added to this SQL must be
        ' doubled.
        Dim sSql As String = "select p.UID from ISH_torranor.MATRIX_DATA m" & vbCrLf &
            vbTab & vbTab & "inner join ish_torranor.PIDX p on lower(p.UID) = m.LEFT_VALUE" & vbCrLf &
            vbTab & vbTab & "where m.ASSIGN_TYPE_UID = '{0}'" & vbCrLf &
            vbTab & vbTab & "and m.TOP_VALUE = '{1}'" & vbCrLf &
            vbTab & vbTab & "and m.VALUE = 'True'"
        Dim typeUIDWE As String = FixedGUIDs.MatrixTemplateElementOptions.AssignTypeUid   ' Spalte UID
        Dim rowUID As Guid = FixedGUIDs.MatrixTemplateElementOptions.ReferenceAsMGDElement   'Spalte Value
        Dim result As HashSet(Of Guid)
        sSql = String.Format(sSql, typeUIDWE, rowUID.ToString)
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sSql))
        result = New HashSet(Of Guid)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            ' The HashSet keeps each UID once even when several matrix rows point to the same
            ' entry.
            For Each row As DataRow In dt.Rows
                Dim uid As Guid = row("UID")
                If Not result.Contains(uid) Then
                    result.Add(uid)
                End If
            Next
            Return result
        End If
        ' When no rows match, the result is Nothing rather than an empty set, so callers must test
        ' for Nothing.
        Return Nothing
    End Function
End Class
