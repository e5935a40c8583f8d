' Stand-in for the host's common business functions (ISH.BLL.FMCommon): the host's 14-character dates
' (yyyyMMddHHmmss, "X14"), readable dates, and look-ups in the host's tables.
Imports System.Globalization
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class FMCommon

        Public Shared Function ToX14Date(value As Date) As String
            Return XMLStructure.DatabaseObjects.ToX14Date(value)
        End Function

        ''' <summary>The day's start: yyyyMMdd000000.</summary>
        Public Shared Function ToX14DateNulled(value As Date) As String
            Return ToX8Date(value) & "000000"
        End Function

        Public Shared Function ToX8Date(value As Date) As String
            Return value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Reads yyyyMMdd[HH[mm[ss]]]; missing time parts are zero, an empty value gives Date.MinValue.</summary>
        Public Shared Function FromX14Date(value As String) As Date
            Return XMLStructure.DatabaseObjects.FromX14Date(value)
        End Function

        Public Shared Function ToReadableDate(value As Date) As String
            Return value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Reads dd.MM.yyyy; an empty value gives Date.MinValue.</summary>
        Public Shared Function FromReadableDate(value As String) As Date
            If String.IsNullOrEmpty(value) Then Return Date.MinValue
            Return Date.ParseExact(value.Trim, "dd.MM.yyyy", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Whether a value holds something: not Nothing, not DBNull, not an empty string.</summary>
        Public Shared Function IsSomething(value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso value.ToString <> String.Empty
        End Function

        ''' <summary>The time from one date to another, and its whole years, months and days.</summary>
        Public Shared Function TimeSpanToDate(fromDate As Date, toDate As Date, Optional ByRef years As Integer = 0, Optional ByRef months As Integer = 0, Optional ByRef days As Integer = 0) As TimeSpan
            months = (toDate.Year - fromDate.Year) * 12 + toDate.Month - fromDate.Month
            If toDate.Day < fromDate.Day Then months -= 1
            days = (toDate - fromDate.AddMonths(months)).Days
            years = months \ 12
            months = months Mod 12
            Return toDate - fromDate
        End Function

        ''' <summary>Whether a table, view, function or procedure exists in the database's catalogue; name as [schema].[name] or name (any schema).</summary>
        Public Shared Function ExistsDbObject(ds As ISHDataSource, name As String) As Boolean
            Dim parts = name.Replace("[", "").Replace("]", "").Split("."c)
            Return ds.RunQuery("SELECT name FROM sys.objects WHERE name=@name AND (@schema IS NULL OR schema_name IS NULL OR schema_name=@schema)",
                               ds.GetNewParameter("@name", parts.Last), ds.GetNewParameter("@schema", If(parts.Length > 1, parts(0), Nothing))).Rows.Count > 0
        End Function

        ''' <summary>The areas (RKV_KEY) a user may see.</summary>
        Public Shared Function GetProjectsByUserID(ds As ISHDataSource, userId As Integer) As DataTable
            Return ds.RunQuery("SELECT RKV_KEY FROM T_FMS_USER_PROJECT WHERE USER_ID=@user", ds.GetNewParameter("@user", userId))
        End Function

        ''' <summary>The object types (ID) a person may see.</summary>
        Public Shared Function GetOTYPByPNR(ds As ISHDataSource, pnr As String) As DataTable
            Return ds.RunQuery("SELECT ID FROM T_FMS_PERSON_OTYP WHERE PNR=@pnr", ds.GetNewParameter("@pnr", If(pnr, "").TrimEnd(";"c)))
        End Function

        ''' <summary>The person's display name (IDENT) for a personnel number.</summary>
        Public Shared Function GetIdentFromPNR(ds As ISHDataSource, pnr As String) As String
            Dim ident = ds.GetValue("SELECT RTRIM(IDENT) FROM T_FMS_PERSON WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr))
            Return If(IsSomething(ident), ident.ToString, String.Empty)
        End Function

    End Class

    ''' <summary>The X14 day start as an extension of Date.</summary>
    Public Module Extensions

        <Runtime.CompilerServices.Extension>
        Public Function ToX14DateNulled(value As Date) As String
            Return FMCommon.ToX14DateNulled(value)
        End Function

    End Module

End Namespace
