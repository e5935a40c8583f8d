' Data access for IT documentation: lookup lists, uniqueness checks on component, inventory,
' barcode and serial numbers, single- and multi-row field updates, moving or swapping components
' between locations and stores, and a change history. Every method is Shared and takes the data
' source as its first argument, so no connection or record state is kept between calls. All SQL
' text carries an @schema placeholder and goes through PrepareSql before the data source runs it.
' ChangeComponent chains several of the other methods (change history, location assignment, column
' swap and store moves) inside one transaction, so their order there matters.
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc
Imports ISH
Imports ISH.XMLStructure

Namespace ModuleLayers.ITDoc
Partial Public Class DBLayerITDoc
    Inherits Data

    Private Shared m_LiegList As HashSet(Of String)

#Region "LookupValues"

    Public Const ImportTypeINSERT As String = "INSERT"
    Public Const ImportTypeUPDATE As String = "UPDATE"
    Public Const ImportTypeColumn As String = "ImportType"
    Public Const RKV_IDNichtVorhanden As String = "RKV_IDNichtVorhanden"

    ''' <summary>
    ''' Holds the same location assign type that other methods here pass straight from FixedGUIDs.
    ''' Because it is a writable shared field, reassigning it affects ChangeComponent and both
    ''' GetRKV_ID lookups but not PasteComponent or QuadrigaElementUpdateRKVID.
    ''' </summary>
    Public Shared AssignType As Guid = FixedGUIDs.QuadrigaStandortAssignType
    Private Shared m_LiegSqlIN As String = String.Empty

    ''' <summary>
    ''' A Nothing name is sent as an empty string, so the query then returns the values stored under
    ''' an empty name rather than failing.
    ''' </summary>
    Public Shared Function SelectLookupValues(ds As XMLStructure.ISHDataSource, name As String) As List(Of String)
        Dim ret As New List(Of String)
        Dim sql = "SELECT VALUE FROM @schema.LOOKUP_VALUES" _
                    & " WHERE NAME=@name order by VALUE"

        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@name", If(name, String.Empty)))
        ' Each row's VALUE is cast to String, so the list keeps the ascending order given by the
        ' ORDER BY.
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                ret.Add(CType(dr("VALUE"), String))
            Next
        End If
        Return ret
    End Function

    Public Shared Function SelectLookupValuesDataView(ds As XMLStructure.ISHDataSource, name As String) As DataView
        Dim ret As New DataView
        Dim sql = "SELECT * FROM @schema.LOOKUP_VALUES" _
                    & " WHERE NAME=@name order by VALUE"

        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@name", If(name, String.Empty)))
        ' Returns the default view of the fresh result table, so sorting or filtering the view
        ' doesn't touch any other query's data.
        ret = dt.DefaultView
        Return ret
    End Function

    Public Shared Function SelectLookupValuesMultiSelectTable(ds As XMLStructure.ISHDataSource, name As String) As DataTable
        ' Prepends a Checked column set to bit 0 on every row, giving callers a boolean column
        ' they can toggle per row next to the lookup's own columns.
        Dim sql = "SELECT Convert(bit,'0') as Checked,* FROM @schema.LOOKUP_VALUES" _
                    & " WHERE NAME=@name order by VALUE"

        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@name", If(name, String.Empty)))
    End Function

    Public Shared Sub DeleteLookupValue(ds As XMLStructure.ISHDataSource, id As Integer)
        ' The id is an Integer, so concatenating it can only produce a number in the statement
        ' text.
        Dim sql As String = "DELETE FROM @schema.LOOKUP_VALUES WHERE LOOKUPID=" & id
        ds.ExcecuteNonQuery(PrepareSql(sql))
    End Sub

    Public Shared Sub InsertLookupValue(ds As XMLStructure.ISHDataSource, name As String, value As String)
        ' LOOKUP_BERID is always written as 0 for values inserted here.
        Dim sql As String = "INSERT INTO @schema.LOOKUP_VALUES (LOOKUPID,LOOKUP_BERID,NAME,VALUE)" _
                            & " VALUES(@id,0,@name,@val)"

        Dim paras As New List(Of Common.DbParameter)
        ' The id comes from a separate MAX+1 query, run just before this insert.
        paras.Add(ds.GetNewParameter("@id", GetNextLookupID(ds)))
        paras.Add(ds.GetNewParameter("@name", name))
        paras.Add(ds.GetNewParameter("@val", value))

        ds.ExcecuteNonQuery(PrepareSql(sql), paras.ToArray)
    End Sub

    Private Shared Function GetNextLookupID(ds As XMLStructure.ISHDataSource) As Integer

        ' Returns one more than the highest LOOKUPID, or 1 when the table is empty because isnull
        ' turns the missing maximum into 0. Example: highest id 41 gives 42.
        Dim sql As String = "SELECT isnull(max(LOOKUPID),0) + 1 FROM @schema.LOOKUP_VALUES"
        Return ds.GetValue(PrepareSql(sql))
    End Function

#End Region


    ''' <summary>
    ''' Counts other components that already carry NewValue, leaving out the record being edited.
    ''' Returns False when at least one other row has it and True otherwise.
    ''' </summary>
    Public Shared Function IsKomponentennummerUnique(ds As XMLStructure.ISHDataSource, ActualRow As DataRow, NewValue As String) As Boolean
        Dim sql As String = "SELECT Count(kom_komponente) FROM @schema.OT_IT_KOMPONENTE" & vbNewLine
        sql &= "WHERE HID <> @hid AND kom_komponente = @val"

        Dim Count As Object
        If Not ActualRow Is Nothing Then
            ' A non-empty ORIG_HID column takes precedence over HID as the record to exclude, so
            ' the row is compared as the record it came from.
            If ActualRow.Table.Columns.Contains("ORIG_HID") AndAlso ActualRow("ORIG_HID").ToString <> String.Empty Then
                Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("ORIG_HID")), ds.GetNewParameter("@val", NewValue))
            Else
                Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("HID")), ds.GetNewParameter("@val", NewValue))
            End If
        Else
            ' With no row, @hid is the empty string, so only rows whose HID is empty are left out
            ' of the count.
            Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ""), ds.GetNewParameter("@val", NewValue))
        End If

        If Not Count Is Nothing AndAlso Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same exclusion rule as IsKomponentennummerUnique, applied to Inventarnummer in OT_Inventar.
    ''' </summary>
    Public Shared Function IsInventarnummerUnique(ds As XMLStructure.ISHDataSource, ActualRow As DataRow, NewValue As String) As Boolean
        Dim sql As String = "SELECT Count(Inventarnummer) FROM @schema.OT_Inventar" & vbNewLine
        sql &= "WHERE HID <> @hid AND Inventarnummer = @val"

        Dim Count As Object
        If Not ActualRow Is Nothing Then
            If ActualRow.Table.Columns.Contains("ORIG_HID") AndAlso ActualRow("ORIG_HID").ToString <> String.Empty Then
                Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("ORIG_HID")), ds.GetNewParameter("@val", NewValue))
            Else
                Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("HID")), ds.GetNewParameter("@val", NewValue))
            End If
        Else
            Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ""), ds.GetNewParameter("@val", NewValue))
        End If

        If Not Count Is Nothing AndAlso Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same exclusion rule, applied to the Barcode column of OT_Inventar.
    ''' </summary>
    Public Shared Function IsBarcodeUnique(ds As XMLStructure.ISHDataSource, ActualRow As DataRow, NewValue As String) As Boolean
        Dim sql As String = "SELECT Count(Barcode) FROM @schema.OT_Inventar" & vbNewLine
        sql &= "WHERE HID <> @hid AND Barcode = @val"

        Dim Count As Object
        If Not ActualRow Is Nothing Then
            If ActualRow.Table.Columns.Contains("ORIG_HID") AndAlso ActualRow("ORIG_HID").ToString <> String.Empty Then
                Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("ORIG_HID")), ds.GetNewParameter("@val", NewValue))
            Else
                Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("HID")), ds.GetNewParameter("@val", NewValue))
            End If
        Else
            Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ""), ds.GetNewParameter("@val", NewValue))
        End If

        If Not Count Is Nothing AndAlso Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Counts every component with the number, with no row excluded. Zero gives NotExisting, two or
    ''' more give NotUnique, and exactly one gives Valid.
    ''' </summary>
    Public Shared Function IsKomponentennummerExistingUnique(ds As XMLStructure.ISHDataSource, Value As String) As KomponentennummerExistingUniqueEnum
        Dim sql As String = "SELECT Count(kom_komponente) FROM @schema.OT_IT_KOMPONENTE WHERE kom_komponente = @val"

        Dim Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@val", Value))

        If Count < 1 Then
            Return KomponentennummerExistingUniqueEnum.NotExisting
        ElseIf Count > 1 Then
            Return KomponentennummerExistingUniqueEnum.NotUnique
        Else
            Return KomponentennummerExistingUniqueEnum.Valid
        End If
    End Function

    Public Shared Function IsSeriennummerUnique(ds As XMLStructure.ISHDataSource, ActualRow As DataRow, NewValue As String) As Boolean
        ' SERIALNR only
        Dim sql As String = "SELECT Count(SERIALNR) FROM @schema.PIDX" & vbNewLine
        ' Only PIDX rows with State 10 are counted. isnull turns a null @hid into an empty string
        ' so the inequality still compares a value.
        sql &= "WHERE HID <> isnull(@hid,'') AND SERIALNR = @val and [State]=10"

        ' SERIALNR only
        Dim Count As Object
        ' ActualRow is dereferenced without a Nothing check, so unlike the inventory and component
        ' checks a row must always be supplied.
        If ActualRow.Table.Columns.Contains("ORIG_HID") AndAlso ActualRow("ORIG_HID").ToString <> String.Empty Then
            Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("ORIG_HID")), ds.GetNewParameter("@val", NewValue))
        Else
            Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("HID")), ds.GetNewParameter("@val", NewValue))
        End If

        If Not Count Is Nothing AndAlso Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function IsSeriennummer2Unique(ds As XMLStructure.ISHDataSource, ActualRow As DataRow, NewValue As String) As Boolean
        ' SERIALNR2 only
        Dim sql As String = "SELECT Count(SERIALNR2) FROM @schema.PIDX" & vbNewLine
        ' Unlike the SERIALNR check, this counts rows in every State and has no isnull around
        ' @hid.
        sql &= "WHERE HID <> @hid AND SERIALNR2 = @val"

        ' SERIALNR2 only
        Dim Count As Object
        If ActualRow.Table.Columns.Contains("ORIG_HID") AndAlso ActualRow("ORIG_HID").ToString <> String.Empty Then
            Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("ORIG_HID")), ds.GetNewParameter("@val", NewValue))
        Else
            Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ActualRow("HID")), ds.GetNewParameter("@val", NewValue))
        End If

        If Not Count Is Nothing AndAlso Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Assigns the component HID to the location RKVID only after DataElements.ValidateAssign
    ''' accepts it.
    ''' </summary>
    Public Shared Sub QuadrigaElementUpdateRKVID(ds As XMLStructure.ISHDataSource, HID As String, RKVID As String, AppSpace As ApplicationSpace, TypeID As Guid)
        Dim result = DataElements.ValidateAssign(ds, FixedGUIDs.QuadrigaStandortAssignType, HID, RKVID, AppSpace.ObjectTypes(TypeID), Nothing, AppSpace)

        ' When the limit is exceeded and the object type allows only one assignment, the existing
        ' location is replaced. Any other refusal only shows the validation message.
        If result.MaxAssignCountExceeded Then
            If AppSpace.ObjectTypes.ContainsKey(TypeID) AndAlso result.MaxAssign = 1 Then
                DataElements.DeleteAssignByHID(ds, FixedGUIDs.QuadrigaStandortAssignType, HID, AppSpace)
                DataElements.InsertAssign(AppSpace.SecurityProvider.UID, ds, FixedGUIDs.QuadrigaStandortAssignType, HID, RKVID, Nothing, Nothing)
            Else
                MsgBox(result.Msg, MsgBoxStyle.Information)
            End If
        Else
            If Not result.Positiv Then
                MsgBox(result.Msg, MsgBoxStyle.Information)
            Else
                DataElements.InsertAssign(AppSpace.SecurityProvider.UID, ds, FixedGUIDs.QuadrigaStandortAssignType, HID, RKVID, Nothing, Nothing)
            End If
        End If
    End Sub

    Public Shared Sub QuadrigaElementSetNummer(ds As XMLStructure.ISHDataSource, HID As String, Nummer As String)
        Dim sql As String = "UPDATE @schema.OT_IT_KOMPONENTE set kom_komponente = @nummer WHERE HID = @hid"
        ' Nothing values for the number or the HID are sent as empty strings.
        ds.ExcecuteNonQuery(PrepareSql(sql), New Common.DbParameter() {ds.GetNewParameter("@nummer", If(Nummer, String.Empty)), ds.GetNewParameter("@hid", If(HID, String.Empty))})
    End Sub

    Public Shared Sub QuadrigaElementSetAnwenderPNR(ds As XMLStructure.ISHDataSource, HID As String, pnr As String)
        Dim sql As String = "UPDATE @schema.OT_IT_KOMPONENTE set Anwender_PNR = @pnr WHERE HID = @hid"
        ds.ExcecuteNonQuery(PrepareSql(sql), New Common.DbParameter() {ds.GetNewParameter("@pnr", If(pnr, String.Empty)), ds.GetNewParameter("@hid", If(HID, String.Empty))})
    End Sub

    Public Shared Sub QuadrigaElementSetKonfiguration(ds As XMLStructure.ISHDataSource, HID As String, Konfiguration As String)
        Dim sql As String = "UPDATE @schema.OT_IT_KOMPONENTE set kom_konfiguration = @konfiguration WHERE HID = @hid"
        ds.ExcecuteNonQuery(PrepareSql(sql), New Common.DbParameter() {ds.GetNewParameter("@konfiguration", If(Konfiguration, String.Empty)), ds.GetNewParameter("@hid", If(HID, String.Empty))})
    End Sub

    ''' <summary>
    ''' The data steps of pasting a cut component into a room (ITDocModule.OnPasteKomponente): it leaves its
    ''' previous store unless that one is virtual, goes into the target store when one is given, is assigned
    ''' to the room in place of its old location and gets the new system.
    ''' </summary>
    Public Shared Sub PasteComponent(ds As XMLStructure.ISHDataSource, appSpace As ApplicationSpace, HID As String, room As String, Konfiguration As String, lager As DataRow, UserID As Integer)
        ' Komponente aus dem vorherigen Lager entfernen, wenn es nicht das virtuelle Lager ist
        Dim VorherigerLagerHID As String = IsComponentInLagerByHID(ds, HID)
        ' An empty result means no previous store; AndAlso then skips the virtual-store check and
        ' nothing is unstored.
        If VorherigerLagerHID <> String.Empty AndAlso Not IsLagerVirtual(ds, VorherigerLagerHID) Then
            UnStoreByHID(ds, HID, appSpace)
        End If

        ' Komponente in Lager verschieben
        If lager IsNot Nothing Then
            ' The target row must provide NAME and ID columns. The component is unstored first, so
            ' it is not left in both stores.
            StoreNewComponent(ds, HID, lager.Item("NAME").ToString, lager.Item("ID"), UserID, appSpace)
        End If

        ' Raum zuweisen
        DataElements.DeleteAssignByHID(ds, FixedGUIDs.QuadrigaStandortAssignType, HID, appSpace)
        ' The old assignment is deleted before the new one is inserted, so the component ends with
        ' the room as its only location of this type.
        DataElements.InsertAssign(appSpace.SecurityProvider.UID, ds, FixedGUIDs.QuadrigaStandortAssignType, HID, room, Nothing, Nothing)

        QuadrigaElementSetKonfiguration(ds, HID, Konfiguration)
    End Sub

    ''' <summary>
    ''' Sets one configuration on every HID in a comma-separated list. Each HID becomes its own
    ''' parameter, so list values never enter the SQL text.
    ''' </summary>
    Public Shared Sub QuadrigaMultiElementsSetKonfiguration(ds As XMLStructure.ISHDataSource, HIDsIN As String, Konfiguration As String)
        Dim paras As New List(Of Common.DbParameter)
        paras.Add(ds.GetNewParameter("@konfiguration", If(Konfiguration, String.Empty)))

        Dim names As New List(Of String)
        Dim hids = SplitInList(HIDsIN)
        ' A blank list returns before any statement is built, so an empty IN () is never sent.
        If hids.Count = 0 Then Return
        For i As Integer = 0 To hids.Count - 1
            ' Example: input "'A','B'" yields @hid0 and @hid1, giving WHERE HID in (@hid0,@hid1).
            Dim paraName As String = "@hid" & i
            names.Add(paraName)
            paras.Add(ds.GetNewParameter(paraName, hids(i)))
        Next

        Dim sql As String = "UPDATE @schema.OT_IT_KOMPONENTE set kom_konfiguration = @konfiguration WHERE HID in (" & String.Join(",", names) & ")"
        ds.ExcecuteNonQuery(PrepareSql(sql), paras.ToArray)
    End Sub

    ''' <summary>
    ''' Splits a comma-separated list whose items may be single-quoted. Outside quotes whitespace is
    ''' dropped; inside quotes it is kept, and a doubled quote becomes one quote.
    ''' </summary>
    Private Shared Function SplitInList(list As String) As List(Of String)
        Dim values As New List(Of String)
        If String.IsNullOrWhiteSpace(list) Then Return values

        Dim current As New System.Text.StringBuilder
        Dim inQuotes As Boolean = False
        Dim i As Integer = 0
        While i < list.Length
            Dim c As Char = list(i)
            If inQuotes Then
                If c = "'"c Then
                    ' Trace for "'a', 'b''c' ,d": the first pair of quotes closes around a, and
                    ' the comma adds "a". The space is skipped, '' inside the second pair appends
                    ' one quote, and the result is "b'c", then "d" at the end.
                    If i + 1 < list.Length AndAlso list(i + 1) = "'"c Then
                        current.Append("'"c)
                        i += 1
                    Else
                        inQuotes = False
                    End If
                Else
                    current.Append(c)
                End If
            ElseIf c = "'"c Then
                inQuotes = True
            ElseIf c = ","c Then
                ' An empty field still adds an entry: "a,,b" gives "a", "", "b", and a trailing
                ' comma adds a final "".
                values.Add(current.ToString)
                current.Clear()
            ElseIf Not Char.IsWhiteSpace(c) Then
                current.Append(c)
            End If
            i += 1
        End While
        ' Adds the last item after the loop, so input with no comma still yields one entry.
        values.Add(current.ToString)

        Return values
    End Function

    Public Shared Function GetHIDFromKomponentenNummer(ds As XMLStructure.ISHDataSource, Nummer As String) As HID
        Dim sql As String = "SELECT HID FROM @schema.OT_IT_KOMPONENTE WHERE kom_komponente = @nummer"

        Dim Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@nummer", Nummer))

        ' A DBNull or empty HID returns Nothing instead of an HID object.
        If Not IsDBNull(Count) AndAlso Not Count = String.Empty Then
            Return New HID(Count)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetHIDFromInventarNummer(ds As XMLStructure.ISHDataSource, Nummer As String) As HID
        Dim sql As String = "SELECT HID FROM @schema.OT_INVENTAR WHERE Inventarnummer = @nummer"

        Dim Count = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@nummer", Nummer))

        If Not IsDBNull(Count) AndAlso Not Count = String.Empty Then
            Return New HID(Count)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetKomponentenNummerFromHID(ds As XMLStructure.ISHDataSource, hid As String) As String
        Dim sql As String = "SELECT kom_komponente FROM @schema.OT_IT_KOMPONENTE WHERE HID = @hid"

        Dim nummer = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", hid))

        ' Returns Nothing, not an empty string, when the component has no number stored.
        If Not IsDBNull(nummer) AndAlso Not nummer = String.Empty Then
            Return nummer
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub InsertChangeHistory(ds As XMLStructure.ISHDataSource, Nummer_a As String, Nummer_b As String, Bez_a As String, Bez_b As String, Standort_a As String, Standort_b As String, UserID As Integer)
        Dim sql As String = "INSERT INTO @schema.OT_IT_CHANGEHISTORY (Nummer_a,Nummer_b,Bezeichnung_a,Bezeichnung_b,Standort_a,Standort_b,CHDAT,CHUID)" & vbNewLine
        ' CHDAT is set by the server's GETDATE(), not by a value from the client.
        sql &= "VALUES (@numa,@numb,@beza,@bezb,@staa,@stab,GETDATE(),@uid)"

        Dim paras As New List(Of System.Data.Common.DbParameter)
        paras.Add(ds.GetNewParameter("@numa", Nummer_a))
        paras.Add(ds.GetNewParameter("@numb", Nummer_b))
        paras.Add(ds.GetNewParameter("@beza", Bez_a))
        paras.Add(ds.GetNewParameter("@bezb", Bez_b))
        paras.Add(ds.GetNewParameter("@staa", Standort_a))
        paras.Add(ds.GetNewParameter("@stab", Standort_b))
        paras.Add(ds.GetNewParameter("@uid", UserID))

        ds.ExcecuteNonQuery(PrepareSql(sql), paras.ToArray)
    End Sub

    Public Shared Function SelectChangeHistory(ds As XMLStructure.ISHDataSource) As DataTable
        Dim sql As String = "SELECT h.*,i.Name as Bearbeiter" & vbNewLine
        sql &= "FROM @schema.OT_IT_CHANGEHISTORY as h" & vbNewLine
        ' This is an inner join, so history rows whose CHUID has no ixuser entry are left out. The
        ' user table name carries no @schema prefix.
        sql &= "INNER JOIN ixuser as i on h.CHUID = i.Id" & vbNewLine
        sql &= "ORDER BY CHDAT desc"

        Return ds.RunQuery(PrepareSql(sql))
    End Function

    ''' <summary>
    ''' Kann eine veraltete Kompnente (z.B. Komp1) auf eine aktuelle Kompnente (z.B. Komp2) umstecken.
    ''' Vorraussetzung, die Komp2 ist ungelagert da IN-Artikel
    ''' Es werden die Infos (Nummer,Bezeichnung, Standort) geprüft --> werden diese verändert, kommt das Stecksymbol
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="OldNumber"></param>
    ''' <param name="NewNumber"></param>
    ''' <param name="AppSpace"></param>
    ''' <param name="isMultiChange">In some customer we need to update the kostenstell</param>
    ''' <remarks></remarks>
    Public Shared Sub ChangeComponent(ds As XMLStructure.ISHDataSource, OldNumber As String, NewNumber As String, AppSpace As ApplicationSpace, UserID As Integer, isMultiChange As Boolean)
        ' Every statement below runs inside this transaction. Any exception rolls it back and is
        ' then rethrown to the caller.
        Dim myTran = ds.BeginTransaction

        Try
            'Alle Daten der Kompnente sammeln
            Dim sql As String = "SELECT HID,kom_konfiguration,Abteilung,Telefonnummer,Netzwerkname,IPAdresse,Sttzpunkt,Switch,Switchport,Outlet,Doseneinsatz,kom_kostenstelle,LagerID FROM @schema.OT_IT_KOMPONENTE" & vbNewLine
            sql &= "WHERE kom_komponente = @nummer"

            ' Both numbers must exist. An empty result makes Rows(0) throw, and the catch block
            ' then rolls back.
            Dim oldRow As DataRow = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@nummer", OldNumber)).Rows(0)
            Dim newRow As DataRow = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@nummer", NewNumber)).Rows(0)

            'Standort oder Arbeitsplatz --> beide sind gleich ---> kann entfernt werden!!!
            Dim dt_old = DataElements.SelectAssignedElements(ds, AppSpace, AssignType, New String() {oldRow("HID")}, DataElements.Side.Right, True)
            Dim dt_new = DataElements.SelectAssignedElements(ds, AppSpace, AssignType, New String() {newRow("HID")}, DataElements.Side.Right, True)
            ' Only the first assigned row's Id2 is taken as the location; no assignment yields an
            ' empty string.
            Dim OldStandort As String = If(Not dt_old Is Nothing AndAlso dt_old.Rows.Count > 0, dt_old.Rows(0).Item("Id2").ToString, "")
            Dim NewStandort As String = If(Not dt_new Is Nothing AndAlso dt_new.Rows.Count > 0, dt_new.Rows(0).Item("Id2").ToString, "")

            ' #### Change History ###
            Dim oleOld = DataElements.SelectElement(ds, New HID(oldRow("HID")), "")
            Dim oleNew = DataElements.SelectElement(ds, New HID(newRow("HID")), "")
            ' The history row is written before any data changes, so it records each component's
            ' name and location from before the swap.
            InsertChangeHistory(ds, OldNumber, NewNumber, oleOld.Name, oleNew.Name, OldStandort, NewStandort, UserID)
            ' #######################

            '### Verknüpfungen
            DataElements.DeleteAssignByHID(ds, AssignType, oldRow("HID"), AppSpace)
            ' The locations are swapped: the old component gets the new one's location and the
            ' other way round. A side without a location is left unassigned.
            If NewStandort <> String.Empty Then
                DataElements.InsertAssign(UserID, ds, AssignType, oldRow("HID"), NewStandort, Nothing, Nothing)
            End If

            DataElements.DeleteAssignByHID(ds, AssignType, newRow("HID"), AppSpace)
            If OldStandort <> String.Empty Then
                DataElements.InsertAssign(UserID, ds, AssignType, newRow("HID"), OldStandort, Nothing, Nothing)
            End If

            '### Update Komponentendaten
            ' auf neue Kompnente die alten Daten einsetzen
            ' # Update Spartenspezifische Sachen
            sql = "UPDATE @schema.OT_IT_KOMPONENTE SET "

            ' Two parameter lists feed the same UPDATE text: one carries the new row's values, the
            ' other the old row's.
            Dim NewParameters As New List(Of Common.DbParameter)
            Dim OldParameters As New List(Of Common.DbParameter)

            ' The customer setting defaults to "ISH" and is upper-cased, so the comparison with
            ' "CALREVEX" ignores case.
            Dim customer As String = PropertyService.Get(Of String)("RKVView.Costumer", "ISH").ToUpper
            ' HID and LagerID are never copied. Stores are handled separately below, and
            ' kom_komponente is not in the SELECT, so the numbers stay with their records.
            Dim IgnoredColumns = New List(Of String)({"HID", "LAGERID"})
            Dim MultiChangeColumns As New List(Of String)
            ' Only for a multi-change with customer CALREVEX is the copy limited to
            ' KOM_KOSTENSTELLE. Otherwise the list stays empty and every remaining column is
            ' copied.
            If isMultiChange AndAlso customer = "CALREVEX" Then
                MultiChangeColumns.Add("KOM_KOSTENSTELLE")
            End If

            '## für alle möglichen außer Nummer, Bezeichnung und Standort !! 
            ' die sollen wie sie sind bleiben
            ' evt. bezeichnung auch tauschen?? --> ja
            For Each col As DataColumn In oldRow.Table.Columns
                ' Of the 13 selected columns, 11 are normally swapped; in the CALREVEX
                ' multi-change case only 1 is.
                If Not IgnoredColumns.Contains(col.ColumnName.ToUpper) Then
                    ' für den Multichange wird die kostenstell geändert
                    If MultiChangeColumns.Count = 0 OrElse MultiChangeColumns.Contains(col.ColumnName.ToUpper) Then
                        sql &= col.ColumnName & " = @" & col.ColumnName & ","
                        NewParameters.Add(ds.GetNewParameter("@" & col.ColumnName, newRow(col.ColumnName)))
                        OldParameters.Add(ds.GetNewParameter("@" & col.ColumnName, oldRow(col.ColumnName)))
                    End If
                End If
            Next

            ' # Nummer von alt nach neu
            sql = sql.TrimEnd(","c)
            ' The trailing comma is trimmed before the WHERE is appended; the filter is by number.
            sql &= " WHERE kom_komponente = @nummer"

            ' The new component's values go to the record numbered OldNumber, and the old
            ' component's values go to NewNumber, which swaps the data.
            NewParameters.Add(ds.GetNewParameter("@nummer", OldNumber))
            OldParameters.Add(ds.GetNewParameter("@nummer", NewNumber))
            ' The first UPDATE doesn't change kom_komponente, so the second one still finds its
            ' record by NewNumber.
            ds.ExcecuteNonQuery(PrepareSql(sql), NewParameters.ToArray)
            ds.ExcecuteNonQuery(PrepareSql(sql), OldParameters.ToArray)

            '### LAGER
            Dim LagerIDOld As Guid? = If(IsDBNull(oldRow("LagerID")), Nothing, oldRow("LagerID"))
            ' DBNull store ids become empty Nullables, so the cases below can be told apart by
            ' HasValue.
            Dim LagerIDNew As Guid? = If(IsDBNull(newRow("LagerID")), Nothing, newRow("LagerID"))

            ' If neither component is stored, nothing happens. If only one is, the other component
            ' is stored in that store and the stored one is taken out.
            If LagerIDOld.HasValue OrElse LagerIDNew.HasValue Then
                If LagerIDOld.HasValue AndAlso Not LagerIDNew.HasValue Then
                    'Neue Kompnente einlagern
                    StoreComponent(ds, NewNumber, AppSpace, String.Empty, LagerIDOld.Value, UserID)

                    'Alte Kompnente auslagern
                    UnStoreComponent(ds, OldNumber, AppSpace)
                ElseIf Not LagerIDOld.HasValue AndAlso LagerIDNew.HasValue Then
                    ' The mirror case: the old component enters the new component's store, and the
                    ' new component is unstored.
                    StoreComponent(ds, OldNumber, AppSpace, String.Empty, LagerIDNew.Value, UserID)
                    UnStoreComponent(ds, NewNumber, AppSpace)
                ElseIf LagerIDOld.HasValue AndAlso LagerIDNew.HasValue Then
                    ' If both are in the same store, no store change is made.
                    If LagerIDOld <> LagerIDNew Then
                        Dim HIDOld = oldRow("HID").ToString
                        Dim HIDNew = newRow("HID").ToString

                        Dim oldId As Guid = SelectLagerKompIDByHID(ds, HIDOld)
                        Dim newId As Guid = SelectLagerKompIDByHID(ds, HIDNew)

                        ' Both are unstored only when their store-entry ids differ, before each is
                        ' stored in the other's store.
                        If oldId <> newId Then
                            'Kompnenten auslagern
                            UnStoreComponent(ds, OldNumber, AppSpace)
                            UnStoreComponent(ds, NewNumber, AppSpace)
                        End If
                        StoreComponent(ds, OldNumber, AppSpace, String.Empty, LagerIDNew.Value, UserID)
                        StoreComponent(ds, NewNumber, AppSpace, String.Empty, LagerIDOld.Value, UserID)
                    End If
                End If
            End If
            '### DONE
            ds.CommitTransaction()
        Catch ex As Exception
            ' The transaction is rolled back only if BeginTransaction returned one.
            If Not myTran Is Nothing Then ds.RollbackTransaction()
            Throw ex
        End Try

    End Sub

    Public Shared Function SelectAllComponentNumbers(ds As XMLStructure.ISHDataSource) As DataTable
        ' Display is built as "number (name)" through a join on UID. Components with a null or
        ' empty number are left out.
        Return ds.RunQuery(PrepareSql("select kom.kom_komponente, kom.kom_komponente + ' (' + pidx.NAME + ')' as Display from @schema.OT_IT_KOMPONENTE as kom inner join @schema.PIDX as pidx on kom.UID = pidx.UID where isnull(kom.kom_komponente,'') <> '' order by kom.kom_komponente"))
    End Function

    ''' <summary>
    ''' zu einer Komponentennummer die RKV_ID aus der Verknüpfungstabelle seleketieren. 
    ''' Nummer --> HID --> Standort bzw. Arbeitsplatz
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="Nummer"></param>
    ''' <param name="AppSpace"></param>
    ''' <returns></returns>
    Public Shared Function GetRKV_IDbyNumber(ds As XMLStructure.ISHDataSource, Nummer As String, AppSpace As ApplicationSpace) As String
        '--> HID holen
        Dim sql As String = "SELECT HID,kom_konfiguration,Abteilung,Telefonnummer,Netzwerkname,IPAdresse,Sttzpunkt,Switch,Switchport,Outlet,Doseneinsatz FROM @schema.OT_IT_KOMPONENTE WHERE kom_komponente = @nummer"
        ' Only HID from this row is used. A number with no matching component makes Rows(0) throw.
        Dim row As DataRow = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@nummer", Nummer)).Rows(0)

        '--> RKV_ID holen  Standort oder Arbeitsplatz --> beide sind gleich ---> kann entfernt werden!!!
        Dim dt = DataElements.SelectAssignedElements(ds, AppSpace, AssignType, New String() {row("HID")}, DataElements.Side.Right, True)

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("Id2").ToString
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' zu einer Komponentennummer die RKV_ID aus der Verknüpfungstabelle seleketieren. 
    ''' HID --> Standort bzw. Arbeitsplatz
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="HID"></param>
    ''' <param name="AppSpace"></param>
    ''' <returns></returns>
    Public Shared Function GetRKV_IDbyHID(ds As XMLStructure.ISHDataSource, HID As String, AppSpace As ApplicationSpace) As String
        ' Returns the Id2 of the first assigned element, or an empty string when the HID has no
        ' assignment of this type.
        Dim dt = DataElements.SelectAssignedElements(ds, AppSpace, AssignType, New String() {HID}, DataElements.Side.Right, True)

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("Id2").ToString
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' einlagern über UID der Komp oder Inv
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="UID"></param>
    ''' <param name="AppSpace"></param>
    ''' <param name="RKV_ID"></param>
    ''' <param name="UserID"></param>
    ''' <remarks></remarks>
    Public Shared Sub StoreByUID(ds As XMLStructure.ISHDataSource, UID As Guid, AppSpace As ApplicationSpace, RKV_ID As String, LagerID As Guid, UserID As Integer)
        ' The application space decides the route: the IT space stores by component, and any other
        ' space stores by inventory.
        If AppSpace.Id = FixedGUIDs.IT_AppSpaceUid Then
            StoreComponentByUID(ds, UID, AppSpace, RKV_ID, LagerID, UserID)
        Else
            StoreInventoryByUID(ds, UID, AppSpace, RKV_ID, LagerID, UserID)
        End If
    End Sub

End Class

End Namespace
