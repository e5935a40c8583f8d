' Moves IT components and inventory items into and out of stores (Lager) and keeps per-store
' minimum stock levels, all through parameterized SQL on an ISHDataSource. Storing first loads the
' store row and may replace the element's room assignment. It then writes the store's name, ID and
' cost centre into the element's row and, for an elimination store, appends a PIDX STATE = 30
' update to the same command. Removal clears those store columns; for components it then counts
' what is left of the same template in that store and raises a PMClient event once that count is
' at or below the configured minimum. Settings read per application space decide whether user
' fields are cleared and whether the department is kept, and a customer property switches how the
' department is filled. Summary queries count active elements outside any store, grouped by type,
' and can run on a worker task.
Imports ISH
Imports ISH.BLL
Imports ISH.Oltp.Interfaces
Imports ISH.Oltp.Parameter
Imports ISH.PM.Runtime.ClientInterface
Imports ISH.XMLStructure
Imports System.Data.Common

Namespace ModuleLayers.ITDoc

    Partial Public Class DBLayerITDoc

        Inherits Data


        ''' <summary>
        ''' Precondition: a component row with this UID must exist, because Rows(0) is read without
        ''' a check. When LagerID matches no store, nothing is done. prevRKVID is read before the
        ''' room assignment is replaced, so the history entry records both the old and the new room.
        ''' </summary>
        Public Shared Sub StoreComponentByUID(ByVal ds As ISHDataSource, ByVal UID As Guid, ByVal AppSpace As ApplicationSpace, ByVal RKV_ID As String, ByVal LagerID As Guid, ByVal UserID As Integer)

            Dim lagerRow As DataRow = SelectLagerByID(ds, LagerID)

            If lagerRow IsNot Nothing Then

                ' Both settings count as on only when they equal "true", ignoring case; any other
                ' text, including an empty value, leaves them off.
                Dim clearUser As String = DataSettings.SelectSetting(ds, "ITDOC", "ITDOC_CLEAR_ANWENDER_ON_STORE", AppSpace.Id)
                Dim preserveAbteilung As String = DataSettings.SelectSetting(ds, "ITDOC", "ITDOC_PRESERVE_ABTEILUNG_ON_STORE", AppSpace.Id)

                ' The selected column list is also the list of columns the UPDATE below rewrites,
                ' so a column added here is overwritten on store. kom_komponente is selected only
                ' for the history text and is skipped later.
                Dim sql As String = "SELECT HID,kom_komponente,kom_konfiguration,Telefonnummer,Netzwerkname,IPAdresse,Sttzpunkt,Switch,Switchport,Outlet,Doseneinsatz,LagerID,LagerName,kom_kostenstelle"
                ' Example: with clearing on and preserve off, the query gains Anwender_PNR,
                ' Anwender_NAME and Abteilung. The loop below resets all three, with Abteilung set
                ' to the store name for CALREVEX.
                If clearUser.ToLower() = "true" Then
                    sql = String.Concat(sql, ",Anwender_PNR,Anwender_NAME")
                End If
                ' Leaving Abteilung out of the SELECT is what preserves it: a column that is not
                ' loaded is never written.
                If preserveAbteilung.ToLower() <> "true" Then
                    sql = String.Concat(sql, ",Abteilung")
                End If

                sql = String.Concat(sql, " FROM @schema.OT_IT_KOMPONENTE WHERE UID = @uid")

                Dim komponentenRow As DataRow = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@uid", UID)).Rows(0)

                ' Assignments of AssignType whose right side is this component's HID are read, and
                ' the first row's Id2 is taken as the current room.
                Dim raumAssignement As DataTable =
                    DataElements.SelectAssignedElements(ds, AppSpace, AssignType, New String() {CStr(komponentenRow("HID"))},
                                                        DataElements.Side.Right, True)
                Dim ownerEntry As PIDXEntry = DataElements.SelectElement(ds, New HID(CStr(komponentenRow("HID"))), "")

                Dim prevRKVID As String = If(raumAssignement IsNot Nothing AndAlso
                                             raumAssignement.Rows.Count > 0, raumAssignement.Rows(0)("Id2").ToString(),
                                             "")
                Dim newRKVID As String = If(RKV_ID <> String.Empty, RKV_ID, "")

                ' The history entry names the owner element and carries the old and new room IDs,
                ' each empty when there is none.
                InsertChangeHistory(ds, komponentenRow("kom_komponente").ToString(), String.Empty, ownerEntry.Name,
                                    "Ins Lager """ & lagerRow("Name") & """ verschoben",
                                    prevRKVID, newRKVID, UserID)

                ' An empty RKV_ID keeps the existing room assignment. Otherwise assignments of
                ' this type for the HID are deleted before the new one is inserted, so the old
                ' room does not stay beside the new one.
                If RKV_ID <> String.Empty Then
                    DataElements.DeleteAssignByHID(ds, AssignType, CStr(komponentenRow("HID")), AppSpace)
                    DataElements.InsertAssign(UserID, ds, AssignType, CStr(komponentenRow("HID")), RKV_ID, Nothing, Nothing)
                End If

                Dim fixsql As String = "UPDATE @schema.OT_IT_KOMPONENTE SET "

                Dim parameterList As New List(Of DbParameter)

                ' The customer property is compared as returned, without case folding, so only the
                ' exact text CALREVEX sends the store name into Abteilung.
                Dim costumer As String = PropertyService.Get(Of String)("RKVView.Costumer", "ISH")

                ' Each loaded column except HID and kom_komponente becomes a SET pair with a
                ' parameter of the same name. LagerName (and Abteilung for CALREVEX) gets the
                ' store name, LagerID gets the store ID as text, and kom_kostenstelle gets the
                ' store's Kostenstelle. Every other column is set to an empty string.
                For Each col As DataColumn In komponentenRow.Table.Columns
                    If col.ColumnName <> "HID" _
                        AndAlso col.ColumnName.ToLower() <> "kom_komponente" Then
                        fixsql &= String.Concat(col.ColumnName, " = @", col.ColumnName, ",")
                        If (col.ColumnName.ToLower() = "Abteilung".ToLower() AndAlso costumer = "CALREVEX") OrElse
                           col.ColumnName.ToLower() = "lagername".ToLower() Then
                            parameterList.Add(ds.GetNewParameter("@" & col.ColumnName, lagerRow("Name")))
                        ElseIf col.ColumnName.ToLower() = "lagerid" Then
                            parameterList.Add(ds.GetNewParameter("@" & col.ColumnName, LagerID.ToString()))
                        ElseIf col.ColumnName.ToLower() = "kom_kostenstelle" Then
                            parameterList.Add(ds.GetNewParameter("@" & col.ColumnName, lagerRow("Kostenstelle").ToString()))
                        Else

                            parameterList.Add(ds.GetNewParameter("@" & col.ColumnName, ""))

                        End If
                    End If
                Next
                ' Removes the comma left after the last SET pair.
                fixsql = fixsql.TrimEnd(","c)
                fixsql = fixsql & " WHERE UID = @uid"

                ' For an elimination store the PIDX state update runs in the same command as the
                ' row update and shares its parameter list. @hid is added only in that case, so
                ' the list matches the SQL.
                If CBool(lagerRow("IsElimination")) Then
                    fixsql &= vbNewLine & vbNewLine & "UPDATE @schema.PIDX SET STATE = 30 WHERE HID = @hid"
                    parameterList.Add(ds.GetNewParameter("@hid", komponentenRow("HID").ToString()))
                End If

                parameterList.Add(ds.GetNewParameter("@uid", UID))

                ds.ExcecuteNonQuery(PrepareSql(fixsql), parameterList.ToArray())

            End If
        End Sub


        ''' <summary>
        ''' Inventory counterpart of StoreComponentByUID. It writes no change history and leaves the
        ''' column update to StoreNewInventory, passing the HID of the element found by UID.
        ''' </summary>
        Protected Shared Sub StoreInventoryByUID(ByVal ds As ISHDataSource, ByVal UID As Guid, ByVal AppSpace As ApplicationSpace, ByVal RKV_ID As String, ByVal LagerID As Guid, ByVal UserID As Integer)

            Dim lagerRow As DataRow = SelectLagerByID(ds, LagerID)

            If lagerRow IsNot Nothing Then

                ' The PIDX entry is looked up by the UID text; its HID keys both the room
                ' assignment and the OT_INVENTAR update.
                Dim inventarOwner As PIDXEntry = DataElements.SelectElement(ds, UID.ToString, "")

                ' Same room-assignment replacement as for components, but with the fixed inventory
                ' room assignment type.
                If RKV_ID <> String.Empty Then
                    DataElements.DeleteAssignByHID(ds, FixedGUIDs.INV_RaumzuweisungAssignUID, inventarOwner.HID.ToString, AppSpace)
                    DataElements.InsertAssign(UserID, ds, FixedGUIDs.INV_RaumzuweisungAssignUID, inventarOwner.HID.ToString, RKV_ID, Nothing, Nothing)
                End If

                StoreNewInventory(ds, inventarOwner.HID.ToString, LagerID, UserID, AppSpace)

            End If
        End Sub

        ''' <summary>
        ''' Same flow as StoreComponentByUID, except the component is found by its kom_komponente
        ''' number. Abteilung is always loaded here, so ITDOC_PRESERVE_ABTEILUNG_ON_STORE plays no
        ''' part. A matching row must exist, since Rows(0) is read directly.
        ''' </summary>
        Public Shared Sub StoreComponent(ByVal ds As ISHDataSource, ByVal Nummer As String, ByVal AppSpace As ApplicationSpace, ByVal RKV_ID As String, ByVal LagerID As Guid, ByVal UserID As Integer)

            Dim lagerRow As DataRow = SelectLagerByID(ds, LagerID)

            If lagerRow IsNot Nothing Then

                Dim clearUser As String = DataSettings.SelectSetting(ds, "ITDOC", "ITDOC_CLEAR_ANWENDER_ON_STORE", AppSpace.Id)
                Dim sql As String = "SELECT HID,kom_konfiguration,Abteilung,Telefonnummer,Netzwerkname,IPAdresse,Sttzpunkt,Switch,Switchport,Outlet,Doseneinsatz,LagerID,LagerName,kom_kostenstelle"
                If clearUser.ToLower() = "true" Then
                    sql = String.Concat(sql, ",Anwender_PNR,Anwender_NAME")
                End If
                sql = String.Concat(sql, " FROM @schema.OT_IT_KOMPONENTE WHERE kom_komponente = @nummer")

                Dim komponentenRow As DataRow = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@nummer", Nummer)).Rows(0)

                Dim raumAssignement As DataTable =
                    DataElements.SelectAssignedElements(ds, AppSpace, AssignType, New String() {CStr(komponentenRow("HID"))},
                                                        DataElements.Side.Right, True)
                Dim ownerEntry As PIDXEntry = DataElements.SelectElement(ds, New HID(CStr(komponentenRow("HID"))), "")

                Dim prevRKVID As String = If(raumAssignement IsNot Nothing AndAlso
                                             raumAssignement.Rows.Count > 0, raumAssignement.Rows(0)("Id2").ToString(),
                                             "")
                Dim newRKVID As String = If(RKV_ID <> String.Empty, RKV_ID, "")

                InsertChangeHistory(ds, Nummer, String.Empty, ownerEntry.Name,
                                    "Ins Lager """ & lagerRow("Name") & """ verschoben",
                                    prevRKVID, newRKVID, UserID)

                If RKV_ID <> String.Empty Then
                    DataElements.DeleteAssignByHID(ds, AssignType, CStr(komponentenRow("HID")), AppSpace)
                    DataElements.InsertAssign(UserID, ds, AssignType, CStr(komponentenRow("HID")), RKV_ID, Nothing, Nothing)
                End If


                Dim fixsql As String = "UPDATE @schema.OT_IT_KOMPONENTE SET "

                Dim parameterList As New List(Of DbParameter)

                ' The customer is upper-cased here, so CALREVEX matches in any casing.
                Dim costumer As String = PropertyService.Get(Of String)("RKVView.Costumer", "ISH").ToUpper()

                ' Only HID is skipped, because kom_komponente is not loaded. For CALREVEX, columns
                ' without a store-specific value are written back with their loaded value, so
                ' Anwender_PNR and Anwender_NAME keep their values even when clearing is on. For
                ' any other customer those columns become empty strings. Example: for customer
                ' calrevex with clearing on, Abteilung takes the store name and Anwender_NAME
                ' keeps its old value.
                For Each col As DataColumn In komponentenRow.Table.Columns
                    If col.ColumnName <> "HID" Then
                        fixsql &= String.Concat(col.ColumnName, " = @", col.ColumnName, ",")
                        If (col.ColumnName.ToLower() = "Abteilung".ToLower() AndAlso costumer = "CALREVEX") OrElse
                           col.ColumnName.ToLower() = "lagername".ToLower() Then
                            parameterList.Add(ds.GetNewParameter("@" & col.ColumnName, lagerRow("Name")))
                        ElseIf col.ColumnName.ToLower() = "lagerid" Then
                            parameterList.Add(ds.GetNewParameter("@" & col.ColumnName, LagerID.ToString()))
                        ElseIf col.ColumnName.ToLower() = "kom_kostenstelle" Then
                            parameterList.Add(ds.GetNewParameter("@" & col.ColumnName, lagerRow("Kostenstelle").ToString()))
                        ElseIf costumer = "CALREVEX" Then
                            parameterList.Add(ds.GetNewParameter("@" & col.ColumnName, komponentenRow.Item(col.ColumnName)))
                        Else

                            parameterList.Add(ds.GetNewParameter("@" & col.ColumnName, ""))

                        End If
                    End If
                Next
                fixsql = fixsql.TrimEnd(","c)
                ' The update is keyed by number, so if several rows share this kom_komponente, all
                ' of them receive the values loaded from the first row.
                fixsql = fixsql & " WHERE kom_komponente = @nummer"

                If CBool(lagerRow("IsElimination")) Then
                    fixsql &= vbNewLine & vbNewLine & "UPDATE @schema.PIDX SET STATE = 30 WHERE HID = @hid"
                    parameterList.Add(ds.GetNewParameter("@hid", komponentenRow("HID").ToString()))
                End If

                parameterList.Add(ds.GetNewParameter("@nummer", Nummer))

                ds.ExcecuteNonQuery(PrepareSql(fixsql), parameterList.ToArray())

            End If
        End Sub

        ''' <summary>
        ''' Stores the element with the given HID under a store name supplied by the caller, without
        ''' reading or rewriting any other columns. The component update runs even when no store
        ''' matches LagerID; the store row is consulted only for the elimination step.
        ''' </summary>
        Public Shared Sub StoreNewComponent(ByVal ds As ISHDataSource, ByVal HID As String, ByVal Lagername As String, ByVal LagerID As Guid, ByVal UserID As Integer, ByVal appSpace As ApplicationSpace)

            Dim sql As String
            Dim costumer As String = PropertyService.Get(Of String)("RKVView.Costumer", "ISH")

            Dim clearUser As String = DataSettings.SelectSetting(ds, "ITDOC", "ITDOC_CLEAR_ANWENDER_ON_STORE", appSpace.Id)


            ' Example: for CALREVEX with clearing on, the SQL becomes SET Abteilung = @lagername,
            ' LagerName = @lagername, LagerID = @lagerid,Anwender_PNR='',Anwender_NAME='' WHERE
            ' HID = @hid.
            sql = "UPDATE @schema.OT_IT_KOMPONENTE SET " & If(costumer = "CALREVEX", "Abteilung = @lagername, ", "") & "LagerName = @lagername, LagerID = @lagerid"
            If clearUser.ToLower() = "true" Then
                sql = String.Concat(sql, ",Anwender_PNR='',Anwender_NAME=''")
            End If

            sql = String.Concat(sql, " WHERE HID = @hid")

            Dim parameterList As New List(Of DbParameter)
            parameterList.Add(ds.GetNewParameter("@lagername", Lagername))
            parameterList.Add(ds.GetNewParameter("@lagerid", LagerID))
            parameterList.Add(ds.GetNewParameter("@hid", HID))

            Dim lagerRow As DataRow = SelectLagerByID(ds, LagerID)

            If lagerRow IsNot Nothing AndAlso CBool(lagerRow("IsElimination")) Then
                ' The appended statement reuses @hid, which is already in the list, so no new
                ' parameter is needed.
                sql &= vbNewLine & vbNewLine & "UPDATE @schema.PIDX SET STATE = 30 WHERE HID = @hid"
            End If

            ds.ExcecuteNonQuery(PrepareSql(sql), parameterList.ToArray())

        End Sub

        ''' <summary>
        ''' Writes the store name from the store row, the store ID and the optional user clearing
        ''' into OT_INVENTAR for the HID. Nothing happens when the store is unknown, and the
        ''' department column is not touched.
        ''' </summary>
        Public Shared Sub StoreNewInventory(ByVal ds As ISHDataSource, ByVal HID As String, ByVal LagerID As Guid, ByVal UserID As Integer, ByVal appSpace As ApplicationSpace)
            Dim lagerRow As DataRow = SelectLagerByID(ds, LagerID)
            If lagerRow IsNot Nothing Then

                Dim costumer As String = PropertyService.Get(Of String)("RKVView.Costumer", "ISH")
                Dim clearUser As String = DataSettings.SelectSetting(ds, "ITDOC", "ITDOC_CLEAR_ANWENDER_ON_STORE", appSpace.Id)

                Dim sql = "UPDATE @schema.OT_INVENTAR SET LagerName = @lagername, LagerID = @lagerid"

                If clearUser.ToLower() = "true" Then
                    sql = String.Concat(sql, ",Anwender_PNR='',Anwender_NAME=''")
                End If

                sql = String.Concat(sql, " WHERE HID = @hid")

                Dim parameterList As New List(Of DbParameter)
                parameterList.Add(ds.GetNewParameter("@lagername", lagerRow("Name").ToString()))
                parameterList.Add(ds.GetNewParameter("@lagerid", LagerID))
                parameterList.Add(ds.GetNewParameter("@hid", HID))

                If CBool(lagerRow("IsElimination")) Then
                    sql &= vbNewLine & vbNewLine & "UPDATE @schema.PIDX SET STATE = 30 WHERE HID = @hid"
                End If

                ds.ExcecuteNonQuery(PrepareSql(sql), parameterList.ToArray())

            End If
        End Sub

        ''' <summary>
        ''' Resolves the component number to its HID and takes the component removal path.
        ''' </summary>
        Public Shared Sub UnStoreComponent(ByVal ds As ISHDataSource, ByVal Nummer As String, ByVal appSpace As ApplicationSpace)

            Dim komponentHID As String = GetHIDFromKomponentenNummer(ds, Nummer).ToString()
            UnStoreComponentByHID(ds, komponentHID, appSpace)
        End Sub

        ''' <summary>
        ''' The application space decides the table: the IT space removes a component, and any other
        ''' space removes an inventory item.
        ''' </summary>
        Public Shared Sub UnStoreByHID(ByVal ds As ISHDataSource, ByVal HID As String, ByVal appSpace As ApplicationSpace)

            If appSpace.Id = FixedGUIDs.IT_AppSpaceUid Then
                UnStoreComponentByHID(ds, HID, appSpace)
            Else
                UnStoreInventoryByHID(ds, HID, appSpace)
            End If

        End Sub

        ''' <summary>
        ''' Precondition: the component must currently be in a store. Its LagerID is parsed into a
        ''' Guid, and that store's row is read before the store columns are cleared.
        ''' </summary>
        Protected Shared Sub UnStoreComponentByHID(ByVal ds As ISHDataSource, ByVal HID As String, ByVal appSpace As ApplicationSpace)


            Dim LagerID As Guid = New Guid(IsComponentInLagerByHID(ds, HID))
            Dim lagerRow As DataRow = SelectLagerByID(ds, LagerID)
            Dim sql As String
            sql = "UPDATE @schema.OT_IT_KOMPONENTE SET LagerID = NULL, LagerName = NULL " &
                  vbNewLine
            ' For a new-devices store, taking a device out stamps Aktivierungsdatum and
            ' Ausgabedatum with the current server time. ISNULL keeps any date that is already
            ' set.
            If CBool(lagerRow("IsNeugeraete")) Then
                sql &= ",Aktivierungsdatum = ISNULL(Aktivierungsdatum,GETDATE())," & "Ausgabedatum = ISNULL(Ausgabedatum,GETDATE())" & vbNewLine
            End If
            sql &= "WHERE HID = @hid"
            ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@hid", HID))


            ' The stock check runs after the clearing update, so the count already excludes this
            ' component. Example: minimum 3 and four in store before removal; three remain, 3 >=
            ' 3, so a Mindestbestand event is created.
            Dim kompid As Guid = SelectLagerKompIDByHID(ds, HID)
            ' Guid.Empty means the element has no template reference, so there is no stock to
            ' count.
            If kompid <> Guid.Empty Then
                Dim minBestand As Integer = SelectMindestbestand(ds, kompid, LagerID)

                ' A minimum of 0 means none is configured, and the check is skipped.
                If minBestand > 0 AndAlso IsComponentAtMindestbestand(ds, kompid, LagerID) Then
                    Dim lagername As String = SelectLagerName(ds, LagerID)

                    Dim komp As PIDXEntry = DataElements.SelectElement(ds, kompid.ToString(), "")
                    If komp IsNot Nothing Then
                        Dim kompName As String = komp.Name

                        Dim aktBestand As Integer = SelectKomponentenBestandInLager(ds, kompid, LagerID)
                        Dim mind As New ITDocMindestbestand(lagername, kompName, minBestand, aktBestand)

                        ' The event is keyed by the store ID and carries the store name, template
                        ' name, minimum and current count.
                        PMClient.CreateEvent(ds, "ITDoc", "Mindestbestand", LagerID.ToString(), mind, appSpace.SecurityProvider.UID)
                    End If
                End If
            Else
                ' Without a template link the user is warned by a message box. It is shown when
                ' the setting is empty or "true" in any case, and suppressed by any other value.
                Dim showMessage As Boolean = True

                Dim valStr As String = DataSettings.SelectSetting(ds, "ITDOC", "ITDOC_Show_Component_Reference_Message", appSpace.Id)
                If Not valStr = String.Empty AndAlso Not valStr.ToLower = "true" Then
                    showMessage = False
                End If

                If showMessage Then
                    MsgBox("Achtung, es konnte keine Komponentenreferenz des Elements zu einem Lagerbestand hergestellt werden." &
                           "Bitte prüfen Sie manuell ob der Lagerbestand für diese Komponentenart noch in ausreichender Menge vorhanden ist.",
                           MsgBoxStyle.Critical,
                           "Komponente aus Lager entfernen...")
                End If
            End If

        End Sub

        ''' <summary>
        ''' Inventory removal only clears the store columns; no dates are stamped and no
        ''' minimum-stock check is made.
        ''' </summary>
        Protected Shared Sub UnStoreInventoryByHID(ByVal ds As ISHDataSource, ByVal HID As String, ByVal appSpace As ApplicationSpace)

            Dim sql As String = "UPDATE @schema.OT_INVENTAR SET LagerID = NULL, LagerName = NULL WHERE HID = @hid"
            ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@hid", HID))

        End Sub

        ''' <summary>
        ''' Returns the element's REF_TEMPLATE_UID. SQL turns a NULL reference into an empty string,
        ''' which fails TryParse and yields Guid.Empty.
        ''' </summary>
        Public Shared Function SelectLagerKompIDByHID(ByVal ds As ISHDataSource, ByVal HID As String) As Guid

            Dim retval As Guid
            Dim sql As String = "SELECT ISNULL(CONVERT(nvarchar(36),REF_TEMPLATE_UID),'') FROM @schema.PIDX as komp" & vbNewLine
            sql &= "WHERE komp.HID = @hid"

            Dim id As Guid

            If Guid.TryParse(ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", HID)).ToString, id) Then
                retval = id
            Else
                retval = Guid.Empty
            End If
            Return retval
        End Function

        ''' <summary>
        ''' Counts the components in the given store whose PIDX entry references the template and
        ''' has STATE 10. standa is the template's entry and kompidx the component's entry.
        ''' </summary>
        Public Shared Function SelectKomponentenBestandInLager(ByVal ds As ISHDataSource, ByVal kompID As Guid, ByVal lagerID As Guid) As Integer

            Dim sql As String = "SELECT count(komp.UID) FROM @schema.PIDX as standa" & vbNewLine
            sql &= "INNER JOIN @schema.PIDX as kompidx on standa.UID = kompidx.REF_TEMPLATE_UID" & vbNewLine
            ' The component table is named with the fixed ISH_TORRANOR schema, not the @schema
            ' placeholder.
            sql &= "INNER JOIN ISH_TORRANOR.OT_IT_KOMPONENTE as komp on kompidx.uid = komp.UID" & vbNewLine
            sql &= "WHERE standa.UID = @kid AND komp.LagerID = @lid AND kompidx.[STATE] = 10"

            Return CInt(ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@kid", kompID), ds.GetNewParameter("@lid", lagerID)))

        End Function

        ''' <summary>
        ''' True when the count of active components of this template in the store is not above its
        ''' minimum. The count stays the Object returned by GetValue and is compared through late
        ''' binding. Example: minimum 2 with count 2 gives True; count 3 gives False.
        ''' </summary>
        Public Shared Function IsComponentAtMindestbestand(ByVal ds As ISHDataSource, ByVal KompID As Guid, ByVal LagerID As Guid) As Boolean

            Dim sql As String = "SELECT count(komp.UID) FROM @schema.PIDX as standa" & vbNewLine
            sql &= "INNER JOIN @schema.PIDX as kompidx on standa.UID = kompidx.REF_TEMPLATE_UID" & vbNewLine
            sql &= "INNER JOIN ISH_TORRANOR.OT_IT_KOMPONENTE as komp on kompidx.uid = komp.UID" & vbNewLine
            sql &= "WHERE standa.UID = @kid AND komp.LagerID = @lid AND kompidx.[STATE] = 10"

            Dim ret As Object = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@kid", KompID), ds.GetNewParameter("@lid", LagerID))

            Return SelectMindestbestand(ds, KompID, LagerID) >= ret

        End Function

        ''' <summary>
        ''' Reads the configured minimum for this template and store as an Integer.
        ''' UpdateMindestbestand leaves either one row or none per pair.
        ''' </summary>
        Public Shared Function SelectMindestbestand(ByVal ds As ISHDataSource, ByVal KompID As Guid, ByVal LagerID As Guid) As Integer

            Dim sql As String = "select Mindestbestand" & vbNewLine
            sql &= "from @schema.OT_IT_LAGER_MINDESTBESTAND" & vbNewLine
            sql &= "where kompid = @kid AND LagerID = @lid" & vbNewLine

            Return CInt(ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@kid", KompID), ds.GetNewParameter("@lid", LagerID)))

        End Function


        ''' <summary>
        ''' Returns the component's LagerID as text, or Nothing when GetValue returns Nothing.
        ''' </summary>
        Public Shared Function IsComponentInLager(ByVal ds As ISHDataSource, ByVal Nummer As String) As String

            Dim sql As String = "SELECT LagerID FROM @schema.OT_IT_KOMPONENTE WHERE kom_komponente = @nummer"
            Dim lagerID As Object = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@nummer", Nummer))
            If lagerID Is Nothing Then
                Return Nothing
            Else
                Return lagerID.ToString
            End If
        End Function

        Public Shared Function IsComponentInLagerByHID(ByVal ds As ISHDataSource, ByVal HID As String) As String

            Dim sql As String = "SELECT LagerID FROM @schema.OT_IT_KOMPONENTE WHERE HID = @hid"
            Dim lagerID As Object = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", HID))
            If lagerID Is Nothing Then
                Return Nothing
            Else
                Return lagerID.ToString
            End If
        End Function

        ''' <summary>
        ''' Same lookup as the component variants, but against OT_INVENTAR.
        ''' </summary>
        Public Shared Function IsInventoryInLagerByHID(ByVal ds As ISHDataSource, ByVal HID As String) As String

            Dim sql As String = "SELECT LagerID FROM @schema.OT_INVENTAR WHERE HID = @hid"
            Dim lagerID As Object = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", HID))
            If lagerID Is Nothing Then
                Return Nothing
            Else
                Return lagerID.ToString
            End If
        End Function

        ''' <summary>
        ''' Reads the store's IsVirtual flag; the ID is passed as text.
        ''' </summary>
        Public Shared Function IsLagerVirtual(ByVal ds As ISHDataSource, ByVal ID As String) As Boolean

            Dim sql As String = "SELECT IsVirtual FROM @schema.OT_IT_LAGER WHERE ID = @id"
            Return CBool(ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@id", ID)))

        End Function

        ''' <summary>
        ''' Uses the fixed ISH_TORRANOR schema, and the SQL goes to GetValue without PrepareSql.
        ''' </summary>
        Public Shared Function SelectLagerName(ByVal ds As ISHDataSource, ByVal LagerID As Guid) As String

            Return ds.GetValue("SELECT Name from ISH_TORRANOR.OT_IT_LAGER WHERE id = @lid", ds.GetNewParameter("@lid", LagerID)).ToString

        End Function

        ''' <summary>
        ''' Lists standard-device templates with their minimum for this store, or 0 when none is
        ''' set. Only this store's minimum rows are joined, so the ISNULL filter keeps every template.
        ''' </summary>
        Public Shared Function SelectLagerMindestbestand(ByVal ds As ISHDataSource, ByVal LagerID As Guid) As DataTable

            ' Each row is labelled with the element name followed by its type name in parentheses,
            ' for example "Laptop (Notebook)".
            Dim sql As String = "select pidx.NAME + ' (' + t.NAME + ')' as NAME, PIDX.UID,ISNULL(mind.Mindestbestand,0) as Mindestbestand" & vbNewLine
            sql &= "from @schema.PIDX" & vbNewLine
            sql &= "left join @schema.TYPES as t on PIDX.TYPE_UID = t.TYPE_UID" & vbNewLine
            sql &= "left join @schema.OT_IT_LAGER_MINDESTBESTAND as mind on pidx.UID = mind.kompid and mind.LagerID = @lagerid" & vbNewLine
            sql &= "where PIDX.HID like '%standardgeraete%' and PIDX.INTEND = 2 and ISNULL(mind.LagerID,@lagerid) = @lagerid" & vbNewLine
            sql &= "order by NAME" & vbNewLine

            Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@lagerid", LagerID))

        End Function

        ''' <summary>
        ''' Replaces the minimum for one store and template. The old row is always deleted, and a
        ''' new one is inserted only for a positive value, so 0 or a negative number removes the
        ''' minimum. Example: 5 leaves one row holding 5; 0 leaves none, and
        ''' SelectLagerMindestbestand then shows 0.
        ''' </summary>
        Public Shared Sub UpdateMindestbestand(ByVal ds As ISHDataSource, ByVal LagerID As Guid, ByVal KompID As Guid, ByVal Mindestbestand As Integer)
            Dim sql As String

            sql = "DELETE FROM @schema.OT_IT_LAGER_MINDESTBESTAND where LagerID = @lagerid AND KompID = @kompid"
            ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@lagerid", LagerID), ds.GetNewParameter("@kompid", KompID))

            If Mindestbestand > 0 Then
                sql = "INSERT INTO @schema.OT_IT_LAGER_MINDESTBESTAND (LagerID,KompID,Mindestbestand) VALUES (@lagerid,@kompid,@mind)"
                ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@lagerid", LagerID), ds.GetNewParameter("@kompid", KompID), ds.GetNewParameter("@mind", Mindestbestand))
            End If

        End Sub

        ''' <summary>
        ''' Runs SelectComponentSummary on a thread-pool task so the caller can await it; that task
        ''' uses the same data source.
        ''' </summary>
        Public Shared Function SelectComponentSummaryAsync(ByVal ds As ISHDataSource) As Task(Of DataTable)

            Return Task.Run(Function() SelectComponentSummary(ds))

        End Function


        Public Shared Function SelectComponentSummary(ByVal ds As ISHDataSource) As DataTable

            ' Counts active (STATE 10) components whose HID starts with Komponenten, that are in
            ' no store and have a location assignment, grouped by type name. Anzeige joins name
            ' and count; for example, a type with 12 such components shows as "Monitor (12)".
            Dim sql As String = "SELECT typ.NAME, Count(*) as Anzahl, typ.NAME + ' (' + CONVERT(nvarchar,Count(*)) + ')' as Anzeige FROM ISH_TORRANOR.pidx" & vbNewLine
            sql &= "INNER JOIN @schema.TYPES as typ on pidx.TYPE_UID = typ.TYPE_UID" & vbNewLine
            sql &= "INNER JOIN @schema.OT_IT_KOMPONENTE as kom on pidx.UID = kom.UID" & vbNewLine
            ' The assignment type is fixed text taken from FixedGUIDs, so only elements with a
            ' location assignment of that type are counted.
            sql &= "INNER JOIN ish_torranor.PIDX_ASSIGNS as pas on pidx.HID = pas.ID1 and pas.XID = '" & FixedGUIDs.QuadrigaStandortAssignType.ToString() & "'" & vbNewLine
            ' The text after -- is an SQL line comment. The trailing vbNewLine ends it, so GROUP
            ' BY and ORDER BY still take effect.
            sql &= "WHERE pidx.[STATE] = 10 AND pidx.HID like 'Komponenten%' AND kom.LagerID is NULL --AND pas.ID2 not in (select RKV_ID from ISH_TORRANOR.OT_IT_LAGER)" & vbNewLine
            sql &= "GROUP BY typ.NAME" & vbNewLine
            sql &= "ORDER BY Anzahl DESC"

            Return ds.RunQuery(PrepareSql(sql))

        End Function

        ''' <summary>
        ''' Task wrapper for SelectInventorySummary, working the same way as
        ''' SelectComponentSummaryAsync.
        ''' </summary>
        Public Shared Function SelectInventorySummaryAsync(ByVal ds As ISHDataSource) As Task(Of DataTable)

            Return Task.Run(Function() SelectInventorySummary(ds))

        End Function

        ''' <summary>
        ''' Same counting for inventory items whose HID starts with INV- and that have a room
        ''' assignment of the inventory type, optionally limited by the m_LiegSqlIN room list.
        ''' </summary>
        Public Shared Function SelectInventorySummary(ByVal ds As ISHDataSource) As DataTable

            Dim sql As String = "SELECT typ.NAME, Count(*) as Anzahl, typ.NAME + ' (' + CONVERT(nvarchar,Count(*)) + ')' as Anzeige FROM ISH_TORRANOR.pidx" & vbNewLine
            sql &= "INNER JOIN @schema.TYPES as typ on pidx.TYPE_UID = typ.TYPE_UID" & vbNewLine
            sql &= "INNER JOIN @schema.OT_INVENTAR as inv on pidx.UID = inv.UID" & vbNewLine
            sql &= "INNER JOIN ish_torranor.PIDX_ASSIGNS as pas on pidx.HID = pas.ID1 and pas.XID = '" & FixedGUIDs.INV_RaumzuweisungAssignUID.ToString() & "'" & vbNewLine
            ' The trailing vbNewLine ends the -- comment, which is what lets the AND filter
            ' appended below still apply.
            sql &= "WHERE pidx.[STATE] = 10 AND pidx.HID like 'INV-%' AND inv.LagerID is NULL --AND pas.ID2 not in (select RKV_ID from ISH_TORRANOR.OT_IT_LAGER)" & vbNewLine

            ' LoadLiegList refills the shared m_LiegSqlIN when another user has become current.
            ' When it stays empty, no room filter is applied.
            LoadLiegList(ds)
            If Not m_LiegSqlIN = String.Empty Then
                ' m_LiegSqlIN is inserted as raw SQL text, so it must already be a valid
                ' comma-separated list of values. It is compared with the first six characters of
                ' the assigned room ID.
                sql &= $"AND (LEFT(pas.ID2,6) in ({m_LiegSqlIN}))" & vbNewLine
            End If

            sql &= "GROUP BY typ.NAME" & vbNewLine
            sql &= "ORDER BY Anzahl DESC"

            Return ds.RunQuery(PrepareSql(sql))

        End Function

    End Class

End Namespace
