' Holds shared lookup helpers for one module. They map position codes to German labels, fetch PIDX
' assignments for a comma-separated list of ids, read a tree's quality and species, and list
' persons. Each helper stands alone; none depends on another or on shared state.
Imports ISH.XMLStructure
Imports ISH.BLL
Imports System.Data.Common

Namespace ModuleLayers.Best

    Public Class DBlayerBest
        Inherits Data

        ''' <summary>
        ''' Matching is case-insensitive, so "LO" and "lo" both give "Links oben". Any unknown code
        ''' gives "Nicht definiert".
        ''' </summary>
        Public Shared Function GetPlatzText(Platz As String) As String

            Select Case Platz.ToLower
                Case "lo"
                    Return "Links oben"
                Case "ro"
                    Return "Rechts oben"
                Case "mo"
                    Return "Mitte oben"
                Case "hl"
                    Return "Hinten links"
                Case "hr"
                    Return "Hinten rechts"
                Case "mv"
                    Return "Mitte vorne"
                Case "ru"
                    Return "Rechts unten"
                Case "vl"
                    Return "Vorne links"
                Case "mu"
                    Return "Mitte unten"
                Case "vr"
                    Return "Vorne rechts"
                Case "lu"
                    Return "Links unten"
                Case "mm"
                    Return "Mitte"
                Case Else
                    Return "Nicht definiert"
            End Select

        End Function

        Public Shared Function SelectPersonForGrab(ByVal ds As ISHDataSource, ByVal RKVIds As String, Optional ByVal AssignType As Guid? = Nothing) As DataTable

            Dim actDateYMD As String = FMCommon.ToX14DateNulled(Now)

            ' Each id gets its own parameter, @rkvid0, @rkvid1 and so on. Input "'a', 'b'" becomes
            ' parameters a and b after trimming spaces and single quotes.
            Dim idValues As String() = RKVIds.Split(","c)
            Dim idNames As New List(Of String)
            Dim parameters As New List(Of DbParameter)

            For i As Integer = 0 To idValues.Length - 1
                Dim paramName As String = "@rkvid" & i.ToString()
                idNames.Add(paramName)
                parameters.Add(ds.GetNewParameter(paramName, idValues(i).Trim().Trim("'"c)))
            Next

            ' Assignments with STATE 30 are excluded, while a NULL STATE is kept. When an
            ' AssignType is given, its Guid text is inlined as an XID filter and no ORDER BY is
            ' added. Otherwise rows are ordered by XID.
            Dim sql As String = _
                 "SELECT * FROM @schema.PIDX_ASSIGNS WHERE ID2 IN (" + String.Join(",", idNames) + ") AND " + _
                    "(STATE<>30 OR STATE IS NULL)" + _
                    If(AssignType.HasValue, "AND XID='" + AssignType.ToString + "'", "ORDER BY XID")

            Return ds.RunQuery(Data.PrepareSql(sql), parameters.ToArray())

        End Function

        Public Shared Function SelectBaumQualitaet(ByVal ds As ISHDataSource, ByVal BaumID As String) As String

            Dim sql As String = "SELECT QUALITAET FROM @schema.OT_BEST_BAUM WHERE RKVID=@id"

            Dim qual As Object = ds.GetValue(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@id", BaumID)})

            ' A tree with no row or a NULL quality is reported as "Gemeinschaftsbaum".
            If qual Is Nothing OrElse IsDBNull(qual) Then qual = "Gemeinschaftsbaum"

            Return CType(qual, String)

        End Function

        Public Shared Function SelectBaumart(ByVal ds As ISHDataSource, ByVal BaumID As String) As String

            Dim sql As String = "SELECT Baumart FROM @schema.OT_BEST_BAUM WHERE RKVID=@id"

            Dim art As Object = ds.GetValue(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@id", BaumID)})

            ' A missing row or a NULL species gives an empty string.
            If art Is Nothing OrElse IsDBNull(art) Then art = String.Empty

            Return art

        End Function

        Public Shared Function SelectAllPersonsForPropertyPublish(ByVal ds As ISHDataSource) As DataTable

            ' Unlike the other queries, this one names its table without the @schema placeholder.
            Dim sql As String = "SELECT PNR,FNAM,VNAM FROM T_FMS_PERSON_BESTATTUNG"

            Return ds.RunQuery(Data.PrepareSql(sql))

        End Function

    End Class

End Namespace
