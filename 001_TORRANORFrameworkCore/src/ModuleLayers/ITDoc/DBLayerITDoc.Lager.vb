' Reads and writes storage location rows in OT_IT_LAGER, and resolves PNR strings to names through
' database functions. Every method takes the ISHDataSource to run on, and each SQL text except the
' PNR lookup goes through PrepareSql before it runs. SelectLager loads all rows and drops those
' whose site code is not in m_LiegList. Deletion only sets the IsDeleted flag. Renaming a location
' also rewrites the copied name and cost centre in OT_IT_KOMPONENTE unless the caller turns that
' off.
Imports System.Data.Common
Imports ISH.XMLStructure
Imports System.Data.SqlClient
Imports System.Guid
Imports System.String

Namespace ModuleLayers.ITDoc

    Partial Public Class DBLayerITDoc
        Inherits Data

        ''' <summary>
        ''' Löst PNRs auf
        ''' </summary>
        ''' <param name="pnr">Eine PNR oder Liste von PNRs beginnend mit R</param>
        Public Shared Function ResolveNameByPNR(ByVal ds As ISHDataSource, ByVal pnr As String) As String
            ' Passes the input and ';' to dbo.ResolvePNRs, then hands that result to
            ' dbo.PnrsToNames with ';', ',' and an empty string, and returns one column.
            Dim sql As String = "select dbo.PnrsToNames(dbo.ResolvePNRs(@pnr,';'), ';',',', '') as ResolvedNames"
            Dim p1 As DbParameter = ds.GetNewParameter("@pnr", pnr)
            Dim dt As DataTable = ds.RunQuery(sql, p1)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' Returns the first row's value. With no table or no rows, the loop never
                    ' returns and the function ends with Nothing, the default for a String.
                    For Each row As DataRow In dt.Rows
                        Return row.Item("ResolvedNames")
                    Next
                End If
            End If
        End Function

        Public Shared Function SelectLager(ByVal ds As ISHDataSource) As DataTable

            Dim sql As String = "SELECT * FROM @schema.OT_IT_LAGER"
            ' Called before the loop below, which filters rows against m_LiegList.
            LoadLiegList(ds)

            Dim lagerData As DataTable = ds.RunQuery(PrepareSql(sql))

            For Each row As DataRow In lagerData.Rows
                Dim lieg As String = String.Empty

                ' Virtual locations take their site code straight from the Liegenschaft column.
                ' InsertVirtualLager never sets that column, so such a row gives "" here and is
                ' kept.
                If row.Item("IsVirtual") Then
                    lieg = row.Item("Liegenschaft").ToString
                Else
                    ' Non-virtual storage locations take their site code from the first six
                    ' characters of RKV_ID, e.g. "ABCDEF-01" gives "ABCDEF". An RKV_ID shorter
                    ' than six characters is used whole, and a null one gives an empty site code.
                    Dim rkv As String = row.Item("RKV_ID").ToString
                    lieg = If(rkv.Length >= 6, rkv.Substring(0, 6), rkv)
                End If
                ' Rows with an empty site code are never filtered out; only a non-empty code
                ' missing from m_LiegList removes a row.
                If lieg <> String.Empty Then
                    If Not m_LiegList.Contains(lieg) Then
                        ' Delete marks the row during the loop, and AcceptChanges after the loop
                        ' removes marked rows, so the caller gets only the kept ones. There is no
                        ' filter on IsDeleted, so soft-deleted locations come back too.
                        row.Delete()
                    End If
                End If
            Next
            lagerData.AcceptChanges()

            Return lagerData
        End Function

        Public Shared Function SelectLagerByID(ByVal ds As ISHDataSource, ByVal lagerId As Guid) As DataRow

            Dim sql As String = "SELECT * FROM @schema.OT_IT_LAGER WHERE ID = @id"

            Dim p1 As DbParameter = ds.GetNewParameter("@id", lagerId)

            Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), p1)

            ' Without ORDER BY, SQL does not fix which row comes first when several match.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            Else
                Return Nothing
            End If

        End Function

        Public Shared Function IsLagerNameUnique(ByVal ds As ISHDataSource, ByVal Name As String) As Boolean

            Dim sql As String = "SELECT Count(*) FROM @schema.OT_IT_LAGER WHERE Name = @name"

            Dim p1 As DbParameter = ds.GetNewParameter("@name", Name)

            ' Unique means no row at all has this name, soft-deleted rows included.
            Return ds.GetValue(PrepareSql(sql), p1) = 0
        End Function

        Public Shared Function SelectLagerByRKVID(ByVal ds As ISHDataSource, ByVal RKVID As String) As DataRow
            Dim sql As String = "SELECT * FROM @schema.OT_IT_LAGER WHERE RKV_ID=@rkv"

            Dim p1 As DbParameter = ds.GetNewParameter("@rkv", RKVID)

            Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), p1)

            ' Several locations can share an RKV_ID, since InsertLager does not check for that.
            ' Only the first row returned is given back.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            Else
                Return Nothing
            End If

        End Function

        Public Shared Function SelectLagerByName(ByVal ds As ISHDataSource, ByVal lagerName As String) As DataRow
            Dim sql As String = "SELECT * FROM @schema.OT_IT_LAGER WHERE Name=@lname"

            Dim p1 As DbParameter = ds.GetNewParameter("@lname", lagerName)

            Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), p1)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function IsLager(ByVal ds As ISHDataSource, ByVal RKV_ID As String) As Boolean

            Dim SQL As String = "SELECT COUNT(RKV_ID) FROM @schema.OT_IT_LAGER WHERE RKV_ID=@rkv"

            Dim p1 As DbParameter = ds.GetNewParameter("@rkv", RKV_ID)

            Dim Ret As Object = ds.GetValue(PrepareSql(SQL), p1)

            ' The DBNull check runs before the numeric compare. A null result counts as "not a
            ' storage location".
            If Not IsDBNull(Ret) AndAlso Ret > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        Public Shared Sub DeleteLager(ByVal ds As ISHDataSource, ByVal ID As Guid)
            ' Soft delete: the row stays in the table with IsDeleted = 1. UnDeleteLager sets the
            ' same flag back to 0.
            Dim SQL As String = "UPDATE @schema.OT_IT_LAGER SET IsDeleted = 1 WHERE ID=@id"

            Dim p1 As DbParameter = ds.GetNewParameter("@id", ID)

            ds.ExcecuteNonQuery(PrepareSql(SQL), p1)
        End Sub

        Public Shared Sub UnDeleteLager(ByVal ds As ISHDataSource, ByVal ID As Guid)
            Dim SQL As String = "UPDATE @schema.OT_IT_LAGER SET IsDeleted = 0 WHERE ID=@id"

            Dim p1 As DbParameter = ds.GetNewParameter("@id", ID)

            ds.ExcecuteNonQuery(PrepareSql(SQL), p1)
        End Sub

        Public Shared Sub UpdateLager(ByVal ds As ISHDataSource, ByVal Name As String, ByVal IsDefault As Boolean, ByVal ID As Guid, ByVal kostenstelle As String, ByVal isElimination As Boolean, ByVal isNeugeraete As Boolean, ByVal rkvid As Object, ByVal liegenschaft As Object, Optional ByVal updateComponent As Boolean = True)
            Dim SQL As String = "UPDATE @schema.OT_IT_LAGER SET Name=@name, IsDefault=@def, Kostenstelle=@kost, IsElimination=@eli, IsNeugeraete=@neu, RKV_ID=@rkvid, Liegenschaft=@lieg WHERE ID=@id"

            Dim p1 As DbParameter = ds.GetNewParameter("@name", Name)
            Dim p2 As DbParameter = ds.GetNewParameter("@def", IsDefault)
            ' The ID goes in as its string form here and in UpdateComponentLager, unlike
            ' DeleteLager, which passes the Guid itself.
            Dim p3 As DbParameter = ds.GetNewParameter("@id", ID.ToString)

            Dim p4 As DbParameter = ds.GetNewParameter("@kost", kostenstelle)
            Dim p5 As DbParameter = ds.GetNewParameter("@eli", isElimination)
            Dim p6 As DbParameter = ds.GetNewParameter("@neu", isNeugeraete)
            ' liegenschaft and rkvid are typed Object, while the other values are typed.
            Dim p7 As DbParameter = ds.GetNewParameter("@lieg", liegenschaft)
            Dim p8 As DbParameter = ds.GetNewParameter("@rkvid", rkvid)

            ds.ExcecuteNonQuery(PrepareSql(SQL), p1, p2, p3, p4, p5, p6, p7, p8)

            ' Runs as a second, separate statement after the location update, so components with
            ' this LagerID get the new name and cost centre. Passing updateComponent = False
            ' leaves their copies unchanged.
            If updateComponent Then UpdateComponentLager(ds, Name, kostenstelle, ID)
        End Sub

        Public Shared Sub UpdateComponentLager(ByVal ds As ISHDataSource, ByVal Name As String, ByVal kostenstelle As String, ByVal lagerID As Guid)
            ' Every component row with this LagerID is rewritten. None is matched by the old name.
            Dim SQL As String = "UPDATE @schema.OT_IT_KOMPONENTE SET lagername=@name, kom_kostenstelle=@kost WHERE LagerID=@id"

            Dim p1 As DbParameter = ds.GetNewParameter("@name", Name)
            Dim p2 As DbParameter = ds.GetNewParameter("@id", lagerID.ToString)
            Dim p3 As DbParameter = ds.GetNewParameter("@kost", kostenstelle)

            ds.ExcecuteNonQuery(PrepareSql(SQL), p1, p2, p3)

        End Sub

        Public Shared Sub InsertLager(ByVal ds As ISHDataSource, ByVal RKV_ID As String, ByVal Name As String)
            ' New physical locations are always inserted with IsDefault = 0; UpdateLager is the
            ' only method here that changes it.
            Dim SQL As String = "INSERT INTO @schema.OT_IT_LAGER (RKV_ID,Name,IsDefault) VALUES (@rkv,@name,0)"

            Dim p1 As DbParameter = ds.GetNewParameter("@rkv", RKV_ID)
            Dim p2 As DbParameter = ds.GetNewParameter("@name", Name)

            ds.ExcecuteNonQuery(PrepareSql(SQL), p1, p2)

        End Sub

        Public Shared Sub InsertVirtualLager(ByVal ds As ISHDataSource, ByVal Name As String)
            ' A virtual location has no RKV_ID, and its site code comes from Liegenschaft (see
            ' SelectLager). That column is left unset here.
            Dim SQL As String = "INSERT INTO @schema.OT_IT_LAGER (RKV_ID,Name,IsVirtual) VALUES (NULL,@name,1)"

            Dim p2 As DbParameter = ds.GetNewParameter("@name", Name)

            ds.ExcecuteNonQuery(PrepareSql(SQL), p2)

        End Sub

    End Class
End Namespace
