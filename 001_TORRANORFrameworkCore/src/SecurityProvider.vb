' Adapts a host security provider to the application's provider by loading, for the current user
' and application space, the user's groups, tree assignments and commands through DataSec, then
' answering command and HID checks from those in-memory collections. LoadGroups must run first,
' because assignments and commands are kept only for loaded groups. LoadAssignment must run before
' LoadCommands, because command spreading looks at each group's assignment count. HID checks let
' exclude assignments veto first, then apply a root-level bypass that queries the database, then
' consult scope assignments. IsHidAssignedSQL turns the same assignments into a cached SQL
' condition with an alias placeholder, while the current user and policy lookups are delegated to
' the wrapped provider.
Imports System.Data
Imports ISH.XMLStructure
Imports Secure.Interface
''' <summary>
''' Application Securityprovider, adapts Secure.Interface.ITorranorSecurityProvider to Secure.Interface.ISecurityProvider
''' </summary>
Public Class SecurityProvider
    Implements ITorranorSecurityProvider

    ''' <summary>
    ''' Data source handed to every DataSec call.
    ''' </summary>
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Supplies the application space id for all loads and resolves command names to command ids.
    ''' </summary>
    Private m_AppSpace As ApplicationSpace
    ''' <summary>
    ''' Wrapped host provider; the current user and policies come from it.
    ''' </summary>
    Private m_SecProvider As ISecurityProvider


    ''' <summary>
    ''' Non-exclude assignments of the user's groups; each is also stored in its group's Assignments
    ''' list.
    ''' </summary>
    Private m_ScopeAssignments As New List(Of SecTreeAssignment)
    ''' <summary>
    ''' Exclude assignments; any match vetoes a HID before scope assignments are consulted.
    ''' </summary>
    Private m_ExcludeAssignments As New List(Of SecTreeAssignment)
    ''' <summary>
    ''' Keyed by group id; a present key means the user is a member of that group.
    ''' </summary>
    Private m_Groups As New Dictionary(Of Int32, SecGroup)
    ''' <summary>
    ''' Command id to name; when several rows share an id, the first name seen wins.
    ''' </summary>
    Private m_Commands As New Dictionary(Of Int32, String)
    Private m_HIDAssignedSQL As String = ""

    ''' <summary>
    ''' Yields -1 when there is no user, but Initialize stops before any load in that case, so -1
    ''' never reaches DataSec from there.
    ''' </summary>
    Public ReadOnly Property UID As Integer
        Get
            If (m_SecProvider.CurrentUser IsNot Nothing) Then
                Return m_SecProvider.CurrentUser.ID
            Else
                Return -1
            End If
        End Get
    End Property


    ''' <summary>
    ''' The user of the wrapped host provider.
    ''' </summary>
    Public ReadOnly Property CurrentUser As SecureUser Implements ISecurityProvider.CurrentUser
        Get
            Return m_SecProvider.CurrentUser
        End Get
    End Property

    ''' <summary>
    ''' Policies are the host's; the wrapped provider answers.
    ''' </summary>
    Public Function GetInheritedSecPolicy(name As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
        Return m_SecProvider.GetInheritedSecPolicy(name)
    End Function

    ''' <summary>
    ''' Exposes the wrapped host provider itself rather than this adapter.
    ''' </summary>
    Public ReadOnly Property RKVSecurityProperty As ISecurityProvider
        Get
            Return m_SecProvider
        End Get
    End Property


    ''' <summary>
    ''' Liefert eine Liste aller aktiven Zuweisungen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ScopeAssignments As List(Of SecTreeAssignment)
        Get
            ' Returns the internal list itself, so changes by callers affect later checks but not
            ' an already cached SQL condition.
            Return m_ScopeAssignments
        End Get
    End Property

    ''' <summary>
    ''' Liefert eine Liste aller aktiven Zuweisungen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ExcludeAssignments As List(Of SecTreeAssignment)
        Get
            Return m_ExcludeAssignments
        End Get
    End Property

    ''' <summary>
    ''' Liefert eine Liste aller Gruppen des Benutzers
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Groups As Dictionary(Of Int32, SecGroup)
        Get
            Return m_Groups
        End Get
    End Property

    ''' <summary>
    ''' Liefert eine Liste aller verfügbaren Kommandos
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Commands As Dictionary(Of Int32, String)
        Get
            Return m_Commands
        End Get
    End Property

    ''' <summary>
    ''' Construction already performs the full load, so database failures surface as the wrapped
    ''' exception thrown by Initialize.
    ''' </summary>
    Public Sub New(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal secProvider As ISecurityProvider)
        m_ds = ds
        m_AppSpace = appSpace
        m_SecProvider = secProvider
        Initialize()
    End Sub

    Public Function Initialize() As Boolean
        Try
            ' Without a user nothing is loaded, all collections stay empty, and every check below
            ' answers False.
            If (m_SecProvider.CurrentUser Is Nothing) Then
                Return False
            End If

            LoadGroups()
            LoadAssignment()
            LoadCommands()
            Return True
        Catch ex As Exception
            ' Any failure in the three loads is rethrown with a German message and the original as
            ' inner exception.
            Throw New Exception("Fehler beim Laden des Programmsicherheitssystems!", ex)
        End Try
    End Function

    Private Sub LoadGroups()
        ' Replaces the dictionary wholesale rather than merging into it.
        m_Groups = DataSec.SelectSecGroups(m_ds, UID, m_AppSpace.Id)
    End Sub

    Private Sub LoadAssignment()
        ' The Element and Exclude scope values are passed as arguments; the rows' id1 column holds
        ' the owning group id.
        Dim tblIds As DataTable = DataSec.SelectSecAssigment(m_ds, SecTreeAssignment.TreeScope.Element, SecTreeAssignment.TreeScope.Exclude)

        For Each row As DataRow In tblIds.Rows
            ' Rows whose group the user is not a member of are dropped, so every kept assignment
            ' belongs to a key in m_Groups.
            If (m_Groups.ContainsKey(row("id1"))) Then
                Dim item As SecTreeAssignment

                item = New SecTreeAssignment(row("id"), row("xid"), row("id2").ToString, row("id1"))

                ' The XID column alone decides whether the row vetoes or grants.
                If (row("XID") = SecTreeAssignment.TreeScope.Exclude) Then
                    m_ExcludeAssignments.Add(item)
                Else
                    m_ScopeAssignments.Add(item)

                    Dim dummy As SecGroup = m_Groups(row("id1"))
                    ' Adding to the group's Assignments matters later: LoadCommands checks that
                    ' count.
                    m_Groups(row("id1")).Assignments.Add(item)
                End If
            End If
        Next

    End Sub

    Private Sub LoadCommands()
        Dim tblIds As DataTable = DataSec.SelectCommands(m_ds, UID, m_AppSpace.Id)

        For Each row As DataRow In tblIds.Rows
            Dim commandId As Int32 = row("ID")
            Dim groupId As Int32 = row("GRPID")
            ' One command usually appears once per group, hence the duplicate guard.
            If Not m_Commands.ContainsKey(commandId) Then
                m_Commands.Add(commandId, row("NAME").ToString)
            End If

            ' Rows for groups not loaded still register the name in m_Commands but grant nothing,
            ' since the checks read only group Commands.
            If (m_Groups.ContainsKey(groupId)) Then
                If Not m_Groups(groupId).Commands.Contains(commandId) Then
                    m_Groups(groupId).Commands.Add(row("ID"))
                End If

                ' A group without scope assignments can never pass a HID check, so its command is
                ' also copied into every TreeAssignDispatcher group, where it can pass through
                ' those groups' assignments.
                If (m_Groups(groupId).Assignments.Count = 0) Then
                    For Each g In m_Groups.Values
                        If g.GroupType = GroupType.TreeAssignDispatcher AndAlso Not g.Commands.Contains(commandId) Then
                            g.Commands.Add(commandId)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prüft, ob entsprechender Command im aktuellen Programmmode verfügbar
    ''' </summary>
    ''' <param name="CmdId"></param>
    ''' <returns></returns>
    Public Function IsCommandAviable(ByVal CmdId As Integer) As Boolean Implements Secure.Interface.ISecurityProvider.IsCommandAviable, Secure.Interface.ITorranorSecurityProvider.IsCommandAviable
        ' Membership only: HIDs and exclusions play no part here.
        For Each grp As SecGroup In m_Groups.Values
            If (grp.Commands.Contains(CmdId)) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Prüft, ob entsprechender Command im aktuellen Programmmode verfügbar
    ''' </summary>
    ''' <param name="commandName"></param>
    ''' <returns></returns>
    Public Function IsCommandAviable(commandName As String) As Boolean Implements Secure.Interface.ISecurityProvider.IsCommandAviable, ITorranorSecurityProvider.IsCommandAviable
        Dim cmd As UICommand
        ' An unknown command name yields False rather than an error.
        cmd = m_AppSpace.GetCommand(commandName)
        If (cmd Is Nothing) Then
            Return False
        End If

        For Each grp As SecGroup In m_Groups.Values
            If (grp.Commands.Contains(cmd.Id)) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Prüft anhand der ZUweisungen, ob der Befehl und Knoten im aktuellen Benutzerumfeld verfügbar sind
    ''' </summary>
    ''' <param name="CmdId"></param>
    ''' <param name="Hid"></param>
    ''' <returns></returns>
    Public Function IsCommandAviable(ByVal CmdId As Integer, ByVal Hid As String) As Boolean Implements Secure.Interface.ISecurityProvider.IsCommandAviable, Secure.Interface.ITorranorSecurityProvider.IsCommandAviable

        ' Exclusions win over every grant, including the root bypass below.
        For Each Item In m_ExcludeAssignments
            If (Item.IsHidExcluded(Hid)) Then
                Return False
            End If
        Next

        ' Eine Root Rechte erteilung wird über details in der Gruppe geregelt, bypassung durch rootobj hid-assign
        Dim isRootHidAssigned = False
        ' The bypass is considered only for level-0 HIDs.
        If (New HID(Hid).Level = 0) Then ' Für die Wurzel gilt immer das normale Rechtesystem
            ' Resolved by name through the application space; if that command is unknown or not
            ' granted, no bypass happens.
            If (IsCommandAviable("TORRANOR_Object_AddRoot")) Then ' Soll für den Typ erlaubt sein
                ' Costs a database query on every level-0 call.
                isRootHidAssigned = DataSec.IsRootHIDAssigned(m_ds, Hid.ToString, m_AppSpace.Id)
            End If
        End If

        For Each Item In m_ScopeAssignments
            ' With the bypass every scope assignment counts as covering, yet the command must
            ' still be in some assignment's group, so a user with no scope assignments gets False
            ' even when the root is assigned.
            If (isRootHidAssigned OrElse Item.IsHidInScope(Hid)) Then
                ' Indexing relies on SrcGroupId being a key of m_Groups, which the group filter in
                ' LoadAssignment is there to keep true.
                If (Me.m_Groups.Item(Item.SrcGroupId).Commands.Contains(CmdId)) Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Prüft anhand der ZUweisungen, ob der Befehl und Knoten im aktuellen Benutzerumfeld verfügbar sind
    ''' </summary>
    ''' <param name="commandName"></param>
    ''' <param name="Hid"></param>
    ''' <returns></returns>
    Public Function IsCommandAviable(commandName As String, Hid As String) As Boolean Implements Secure.Interface.ISecurityProvider.IsCommandAviable, ITorranorSecurityProvider.IsCommandAviable
        Dim cmd As UICommand
        cmd = m_AppSpace.GetCommand(commandName)
        If (cmd Is Nothing) Then
            Return False
        End If

        ' Same rules as the id overload once the name is resolved.
        Return IsCommandAviable(cmd.Id, Hid)
    End Function


    ''' <summary>
    ''' Prüft anhand der ZUweisungen, ob Knoten im aktuellen Benutzerumfeld verfügbar ist
    ''' </summary>
    ''' <param name="Hid"></param>
    ''' <returns></returns>
    Public Function IsHidAssigned(ByVal Hid As String) As Boolean
        Return IsHidAssigned(New HID(Hid))
    End Function

    ''' <summary>
    ''' Same order as the command check, but no command is required and a successful root bypass
    ''' returns True directly.
    ''' </summary>
    Public Function IsHidAssigned(ByVal Hid As HID) As Boolean
        For Each Item In m_ExcludeAssignments
            If (Item.IsHidExcluded(Hid)) Then
                Return False
            End If
        Next

        ' Eine Root Rechte erteilung wird über details in der Gruppe geregelt, bypassung durch rootobj hid-assign
        If (Hid.Level = 0) Then ' Für die Wurzel gilt immer das normale Rechtesystem
            If (IsCommandAviable("TORRANOR_Object_AddRoot")) Then
                If (DataSec.IsRootHIDAssigned(m_ds, Hid.ToString, m_AppSpace.Id)) Then
                    Return True
                End If
            End If
        End If

        For Each Item In m_ScopeAssignments
            If (Item.IsHidInScope(Hid)) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Doubles single quotes, for example "a'b" becomes "a''b"; Nothing becomes an empty literal.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    Public Function IsHidAssignedSQL(ByVal PIDXTableAlias As String) As String
        Dim HidAyssignedSql As String = ""
        Dim RemoveHidAyssignedSql As String = ""

        If (m_HIDAssignedSQL = String.Empty) Then
            ' HIDs in denen Befehle ausgeführt werden dürfen
            Dim semi_Assignments As New Dictionary(Of String, SecTreeAssignment)
            Dim assingedElements As New HashSet(Of String)
            Dim assingedChildren As New HashSet(Of String)
            Dim assignmentsIdsToDel As New HashSet(Of Int32)

            ' Only the first Subtree assignment per HID text is kept as representative; later ones
            ' with the same HID are marked to be skipped.
            For Each item As SecTreeAssignment In ScopeAssignments
                If item.Scope = SecTreeAssignment.TreeScope.Subtree Then
                    If Not semi_Assignments.ContainsKey(item.HID.ToString) Then
                        semi_Assignments.Add(item.HID.ToString, item)
                    Else
                        assignmentsIdsToDel.Add(item.Id)
                    End If
                End If
            Next

            ' idsId in denen Befehle ausgeführt werden dürfen
            For Each hid1 As String In semi_Assignments.Keys
                For Each hid2 As String In semi_Assignments.Keys
                    If hid1 <> hid2 OrElse semi_Assignments(hid1).Id <> semi_Assignments(hid2).Id Then
                        ' A subtree whose HID lies under another subtree's HID is covered by that
                        ' one's LIKE clause and is dropped. Example: "1-2-5" under "1-2". Same-key
                        ' pairs are the same item and are skipped by the condition above.
                        If hid1.StartsWith(hid2 & "-") Then
                            Dim tmpAss As SecTreeAssignment = semi_Assignments(hid1)

                            If Not assignmentsIdsToDel.Contains(tmpAss.Id) Then
                                assignmentsIdsToDel.Add(tmpAss.Id)
                            End If
                        End If
                    End If
                Next
            Next

            ' Ruecksicht auf Children und Element halten
            For Each item As SecTreeAssignment In ScopeAssignments
                ' An Element or Children assignment at or under a kept subtree is covered by that
                ' subtree's LIKE clause. For example, "1-2-5" under "1-2" is dropped, while "1-20"
                ' is not, because the prefix test includes the hyphen.
                If item.Scope = SecTreeAssignment.TreeScope.Element OrElse item.Scope = SecTreeAssignment.TreeScope.Children Then
                    Dim tmpStrHid As String = item.HID.ToString

                    For Each assHid As String In semi_Assignments.Keys
                        If tmpStrHid = assHid OrElse tmpStrHid.StartsWith(assHid & "-") Then
                            If assignmentsIdsToDel.Contains(item.Id) Then
                                Exit For
                            Else
                                assignmentsIdsToDel.Add(item.Id)
                                Exit For
                            End If
                        End If
                    Next

                    ' A second Element assignment on the same HID would only repeat the clause.
                    If item.Scope = SecTreeAssignment.TreeScope.Element Then
                        If assingedElements.Contains(item.HID.ToString) Then
                            If Not assignmentsIdsToDel.Contains(item.Id) Then
                                assignmentsIdsToDel.Add(item.Id)
                            End If
                        Else
                            assingedElements.Add(item.HID.ToString)
                        End If
                    End If

                    ' The same for duplicate Children assignments on one HID.
                    If item.Scope = SecTreeAssignment.TreeScope.Children Then
                        If assingedChildren.Contains(item.HID.ToString) Then
                            If Not assignmentsIdsToDel.Contains(item.Id) Then
                                assignmentsIdsToDel.Add(item.Id)
                            End If
                        Else
                            assingedChildren.Add(item.HID.ToString)
                        End If
                    End If
                End If
            Next

            For Each hid1 As String In semi_Assignments.Keys
                For Each hid2 As String In semi_Assignments.Keys
                    If semi_Assignments(hid1).Id <> semi_Assignments(hid2).Id Then
                        If hid2.StartsWith(hid1 & "-") Then
                            If Not assignmentsIdsToDel.Contains(semi_Assignments(hid2).Id) Then
                                assignmentsIdsToDel.Add(semi_Assignments(hid2).Id)
                            End If
                        End If
                    End If
                Next
            Next

            ' Sql erzeugen
            For Each item As SecTreeAssignment In ScopeAssignments
                ' Surviving assignments are emitted in list order, each fragment starting with "
                ' OR ".
                If Not assignmentsIdsToDel.Contains(item.Id) Then
                    Select Case item.Scope
                        Case SecTreeAssignment.TreeScope.Element
                            ' For example, HID "1-2" gives " OR @alias.HID = '1-2' ".
                            HidAyssignedSql &= " OR @alias.HID = '" & EscapeSqlLiteral(item.HID.ToString) & "' "
                        Case SecTreeAssignment.TreeScope.Subtree
                            ' Matches the node itself plus every descendant; "1-2" matches "1-2"
                            ' and "1-2-7", but not "1-20".
                            HidAyssignedSql &= " OR @alias.HID = '" & EscapeSqlLiteral(item.HID.ToString) & "' OR @alias.HID Like '" & EscapeSqlLiteral(item.HID.ToString()) & "-%' "
                        Case SecTreeAssignment.TreeScope.Children
                            ' The LIKE alone would match all descendants; requiring INTEND to
                            ' equal the node's level plus one keeps only direct children.
                            HidAyssignedSql &= " OR ( @alias.HID Like '" & EscapeSqlLiteral(item.HID.ToString()) & "-%' AND @alias.INTEND = " & (item.HID.Level + 1) & " ) "
                        Case SecTreeAssignment.TreeScope.Parent
                            ' Grants only the parent node of the assigned HID.
                            HidAyssignedSql &= " OR @alias.HID = '" & EscapeSqlLiteral(item.HID.Parent.ToString) & "' "
                    End Select
                End If
            Next

            ' Assignment der Exclude HIDS
            ' Rein HID als Suchstring ist nicht möglich da HIDs geht das Child taggen können
            Dim semi_Excludes As New Dictionary(Of String, SecTreeAssignment)
            Dim removeIdsToDel As New HashSet(Of Int32)

            ' Exclusions are deduplicated by HID text in the same way as subtrees.
            For Each item As SecTreeAssignment In ExcludeAssignments
                If Not semi_Excludes.ContainsKey(item.HID.ToString) Then
                    semi_Excludes.Add(item.HID.ToString, item)
                Else
                    removeIdsToDel.Add(item.Id)
                End If
            Next

            For Each hid1 As String In semi_Excludes.Keys
                For Each hid2 As String In semi_Excludes.Keys
                    If hid1 <> hid2 OrElse semi_Excludes(hid1).Id <> semi_Excludes(hid2).Id Then
                        ' An exclusion nested under another, such as "1-2-7" under "1-2", is
                        ' already covered by the outer LIKE.
                        If hid1.StartsWith(hid2 & "-") Then
                            Dim tmpAss As SecTreeAssignment = semi_Excludes(hid1)

                            If Not removeIdsToDel.Contains(tmpAss.Id) Then
                                removeIdsToDel.Add(tmpAss.Id)
                            End If
                        End If
                    End If
                Next
            Next

            For Each item As SecTreeAssignment In ExcludeAssignments
                If Not removeIdsToDel.Contains(item.Id) Then
                    ' Each remaining exclusion removes the node and its whole subtree.
                    RemoveHidAyssignedSql &= " OR @alias.HID = '" & EscapeSqlLiteral(item.HID.ToString) & "' OR @alias.HID Like '" & EscapeSqlLiteral(item.HID.ToString) & "-%' "
                End If
            Next

            If HidAyssignedSql <> String.Empty Then
                ' Substring(3) drops the leading " OR". For example, " OR @alias.HID = '1' "
                ' becomes "(  @alias.HID = '1'  )".
                HidAyssignedSql = "( " & HidAyssignedSql.Substring(3) & " )"

                ' Exclusions are attached only when a grant clause exists; with no grants the
                ' result is empty no matter how many exclusions there are.
                If RemoveHidAyssignedSql <> String.Empty Then
                    HidAyssignedSql &= " AND NOT ( " & RemoveHidAyssignedSql.Substring(3) & " )"
                End If
            End If

            ' Cached with the placeholder intact so that the alias substitution stays per call.
            m_HIDAssignedSQL = HidAyssignedSql
        Else
            HidAyssignedSql = m_HIDAssignedSQL
        End If

        ' The alias is inserted verbatim, without escaping.
        Return HidAyssignedSql.Replace("@alias", PIDXTableAlias)
    End Function

    Public Function IsUserInGroup(ByVal groupId As Integer) As Boolean
        ' True only for groups loaded for the current user and application space.
        Return m_Groups.ContainsKey(groupId)
    End Function
End Class
