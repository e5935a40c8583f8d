' Read plant records for water data from two SQL Server views, each adding an empty Uebernahme
' column for the caller to fill. Any exception is logged and shown through ISH.LogHandler, and the
' function returns Nothing, so callers must handle a missing table.
Imports System.Data.Common
Public Class DBLayerWasserdaten
    Public Shared Function GetWasserdaten(ByVal ds As ISH.XMLStructure.ISHDataSource) As DataTable
        Try
            Dim sql As String = ""
            sql += "select " & vbNewLine
            ' The empty-string Uebernahme column gives each row a slot for the caller to fill.
            sql += "GANR,WANR,WATNR,Anlagetyp,Anlageteiltyp,fam_name,liegid,wirtschaftskoerper,'' as Uebernahme" & vbNewLine
            sql += "from [dbo].[GBMAnlagenWIS_Bearbeitung] " & vbNewLine
            ' Only plants with notwendig set to 2 are returned.
            sql += "where notwendig=2" & vbNewLine
            Return ds.RunQuery(sql)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(DBLayerWasserdaten), "Fehler beim Auslesen der Wasserdaten " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetWasserdatenNeueAnalgen(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal ShowAlle As Boolean) As DataTable
        Try
            Dim sql As String = ""
            ' liegid is returned as an empty string here, so rows have the same column name as
            ' GetWasserdaten.
            sql += "select GANR,WANR,WATNR,Wasserbuch,Anlagename,Anlagetyp,Anlageteilname,Anlageteiltyp,'' as liegid,'' as Uebernahme" + vbNewLine
            sql += "	from [dbo].[GBMAnlagenWIS]" & vbNewLine
            ' When ShowAlle is False, plants already present in OT_ANLAGEN_WASSERDATEN are left
            ' out. They are matched on a GANR-WANR-WATNR key string, so 12, 3, 4 becomes "12-3-4".
            If Not ShowAlle Then
                sql += " where convert(nvarchar,ganr) + '-' + convert(nvarchar,wanr) + '-' + convert(nvarchar,WATNR) " & vbNewLine
                sql += "not in (select  distinct convert(nvarchar,ganr) + '-' + convert(nvarchar,wanr) + '-' + convert(nvarchar,WATNR)  from ISH_torranor.OT_ANLAGEN_WASSERDATEN)" & vbNewLine
            End If
            ' The order clause is appended after the optional filter, so it applies in both cases.
            sql += "order by ganr,wanr,watnr"
            Return ds.RunQuery(sql)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(DBLayerWasserdaten), "Fehler beim Auslesen der Wasserdaten(von den neuen Anlagen) " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try
    End Function

End Class
