Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.Domain.CPS
Imports ISH.IShared.ObjectList
Imports System.Data.Common
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Namespace ModuleLayers.CPS
''' <summary>
''' Shared data-access helpers that read and write interface, connection point (CP) and medium
''' definitions and instances through an ISHDataSource, along with schema images, XAML templates,
''' schema views and dependency-tree rows. Definitions control instances: interface definitions
''' belong to a type, CP definitions are assigned to them with Anzahl and Last counts, and medium
''' definitions are assigned to CP definitions. Instances attach interfaces to element HIDs, create
''' CPs as PIDX children with port numbers, and join CPs through medium instances whose
''' OD_CPMEDIUM_INSTANCES_ASSIGN rows carry Source/Sink flags. ValidateConnection and
''' CreateConnection use SelectCPLast and CheckFreeCPs to spread one connection over consecutive
''' ports, and the standard-assignment methods rely on port 1 of a fixed interface definition. The
''' class holds no state, and its SQL goes through PrepareSql before it runs.
''' </summary>
Public Class DBLayerCPS
    Inherits Data
    Public Const ElementPrefix As String = "VERKAB-"
    Public Const ElementTypeID As Integer = 22000
    ''' <summary>
    ''' Interface instance name that CreateElementAssignConnections gives to the standard interface
    ''' it creates on a parent element.
    ''' </summary>
    Public Const Standard_Zuweisung_Interface_Name As String = "Standardverbindung"
    ''' <summary>
    ''' Default name prefix for the single standard CP, so the CP becomes "StandardCP1" with HID
    ''' "&lt;parent&gt;-StandardCP1".
    ''' </summary>
    Public Const Standard_Zuweisung_CP_Name As String = "StandardCP"
    ''' <summary>
    ''' Medium instance name that CreateElementAssignConnections passes to CreateConnection for
    ''' standard connections.
    ''' </summary>
    Public Const Standard_Zuweisung_Medium_Name As String = "Standardmedium"


    ''' <summary>
    ''' Lädt alle Templates
    ''' </summary>
    Public Shared Function LoadAllTemplates(ds As ISHDataSource) As List(Of Template)
        ' Images come first, then templates, so callers get one list ordered by kind. A DBNull in
        ' ID, Name or CategoryID makes the CInt/CStr cast throw.
        Dim sSql As String = "SELECT * FROM Schema_Images"
        Dim dt As DataTable = ds.RunQuery(sSql)
        Dim AllTemplates As New List(Of Template)
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                AllTemplates.Add(New Template(VisualType.Image, CInt(dr("ID")), CStr(dr("Name")), CInt(dr("CategoryID"))))
            Next
        End If

        ' A None entry goes in as a separator only after at least one image. With no images the
        ' list is still empty here, so templates follow nothing.
        If AllTemplates.Count > 0 Then
            AllTemplates.Add(New Template(VisualType.None, 0, String.Empty, 0))
        End If

        sSql = "SELECT * FROM Schema_Templates"
        dt = ds.RunQuery(sSql)
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                AllTemplates.Add(New Template(VisualType.Template, CInt(dr("ID")), CStr(dr("Name")), CInt(dr("CategoryID"))))
            Next
        End If

        ' If no templates followed, the separator is the last entry and is removed. Example: 2
        ' images and 0 templates gives a list of 3 here and of 2 after this step. With 2 images
        ' and 1 template the list keeps 4 entries, the None entry in the middle.
        If AllTemplates.Count > 0 AndAlso AllTemplates(AllTemplates.Count - 1).Type = VisualType.None Then
            AllTemplates.RemoveAt(AllTemplates.Count - 1)
        End If

        Return AllTemplates
    End Function
    ''' <summary>
    ''' Lädt ein Image aus der Datenbank
    ''' </summary>
    Public Shared Function LoadImageFromDB(ds As ISHDataSource, ID As Integer) As Image
        ' ID is an Integer, so concatenating it can only produce a number in the SQL text.
        Dim sSQL As String = "SELECT * FROM Schema_Images WHERE ID=" & ID
        Dim dt As DataTable = ds.RunQuery(sSQL)

        If dt.Rows.Count > 0 Then
            ' ImageSourceConverter turns the stored Image column value into an ImageSource. A
            ' value the converter cannot handle throws instead of returning Nothing.
            Dim NewSource As ImageSource = New ImageSourceConverter().ConvertFrom(dt.Rows(0)("Image"))
            Return New Image With {.Source = NewSource}
        End If
        ' Nothing signals that no image row has this ID.
        Return Nothing
    End Function
    ''' <summary>
    ''' Lädt ein Template aus der Datenbank
    ''' </summary>
    Public Shared Function LoadTemplateFromDB(ds As ISHDataSource, ID As Integer) As FrameworkElement
        ' Only the first matching row is used. Its Xaml column is parsed into a live WPF object
        ' tree.
        Dim sSQL As String = "SELECT * FROM Schema_Templates WHERE ID=" & ID
        Dim dt As DataTable = ds.RunQuery(sSQL)

        If dt.Rows.Count > 0 Then
            ' XamlReader.Parse throws on malformed markup. The parsed root is returned as a
            ' FrameworkElement, so the markup has to describe one.
            Return System.Windows.Markup.XamlReader.Parse(dt.Rows(0)("Xaml"))
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Prüft ob für einen Type schon irgendwelche Interface Defs existieren
    ''' </summary>
    Public Shared Function ExistsInterfaceDefForType(ds As ISHDataSource, TypeID As Guid) As Boolean
        ' True when at least one interface definition row exists for the type, no matter its name
        ' or description.
        Return SelectInterfaceDefinitions(ds, TypeID).Rows.Count > 0
    End Function
    ''' <summary>
    ''' Prüft ob eine Instanz für ein Element schon im Projekt existiert
    ''' </summary>
    Public Shared Function ExistsInstance(ds As ISHDataSource, ElementHID As String, Schema As Guid) As Boolean
        ' Counts the interface instances of any definition on the HID. The Schema argument plays
        ' no part in the query.
        Return SelectInterfaceInstances(ds, ElementHID).Rows.Count > 0
    End Function
    ''' <summary>
    ''' Prüft ob zu einem Element ein Interface in der gegebenen Art im Projekt existiert
    ''' </summary>
    Public Shared Function ExistsInterfaceInstance(ds As ISHDataSource, InterfaceDefID As Guid, ElementHID As String) As Boolean
        ' The HID is a parameter, and Nothing becomes an empty string so the parameter always has
        ' a value. The definition id goes into the text as its Guid string form.
        Dim sSql As String = "SELECT * FROM @schema.OD_INTERFACE_INSTANCES WHERE ElementHID=@hid AND DefUID ='" & InterfaceDefID.ToString & "'"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@hid", If(ElementHID, String.Empty))})
        ' A Nothing table is treated the same as an empty one.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' lädt alle Interfaces die einen gegebenen Type haben
    ''' </summary>
    Public Shared Function SelectInterfaceDefinitions(ds As ISHDataSource, TypeID As Guid) As DataTable
        ' Returns every interface definition row for the type. There is one row per
        ' name/description pair that AssignTypeToInterface or UpdateInterface created.
        Dim sSql As String = "SELECT * FROM @schema.OD_INTERFACE_DEFINITIONS WHERE Type_UID='" & TypeID.ToString & "'"
        Return ds.RunQuery(PrepareSql(sSql))
    End Function
    ''' <summary>
    ''' Adds each CP definition's Anzahl from its assignment. The WHERE on the joined assignment
    ''' column drops definitions with no assignment to this interface, so the LEFT JOIN acts as an
    ''' inner join.
    ''' </summary>
    Public Shared Function SelectCPDefinitions(ds As ISHDataSource, InterfaceDefID As Guid) As DataTable
        Dim sSql As String = "SELECT def.*, ass.Anzahl from @schema.OD_CONNECTIONPOINT_DEFINITIONS as def" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_INTERFACECP_ASSIGN as ass on ass.CP_UID=def.UID" & vbNewLine
        sSql &= "WHERE ass.INTERFACE_UID='" & InterfaceDefID.ToString & "'"
        Return ds.RunQuery(PrepareSql(sSql))
    End Function
    ''' <summary>
    ''' lädt alle Interfaces für ein Element
    ''' </summary>
    Public Shared Function SelectInterfaceInstances(ds As ISHDataSource, ElementHID As String) As DataTable
        ' All interface instances of the element, sorted by instance name. IsConnected,
        ' IsElementConnected and DeleteInstance iterate over this result.
        Dim sSql As String = "SELECT * FROM @schema.OD_INTERFACE_INSTANCES WHERE ElementHID=@hid ORDER BY Name"
        Return ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@hid", If(ElementHID, String.Empty))})
    End Function
    ''' <summary>
    ''' Gibt das Interface für gegebe Element und gegebenen Def zurück (Nothing wenn es nicht existiert)
    ''' </summary>
    Public Shared Function SelectInterfaceInstance(ds As ISHDataSource, ElementHID As String, InterfaceDefID As Guid) As DataRow
        ' Only the first row is returned, so if an element has more than one instance of the same
        ' definition, the others are ignored.
        Dim sSql As String = "SELECT * FROM @schema.OD_INTERFACE_INSTANCES WHERE ElementHID=@hid AND DefUID ='" & InterfaceDefID.ToString & "'"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@hid", If(ElementHID, String.Empty))})
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The subquery compares with "=", so it has to yield at most one INT_INS_UID. Each CP_UID
    ''' belongs to one interface instance, which makes the result one row or none.
    ''' </summary>
    Public Shared Function SelectInterfaceInstancesFromCP(ds As ISHDataSource, CPID As Guid) As DataTable
        Dim sSql As String = "SELECT * FROM @schema.OD_INTERFACE_INSTANCES WHERE UID=(SELECT INT_INS_UID FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE CP_UID='" & CPID.ToString & "')"
        Return ds.RunQuery(PrepareSql(sSql))
    End Function

    ''' <summary>
    ''' lädt die CP instanzen zu einem Interface
    ''' </summary>
    Public Shared Function SelectCPInstances(ds As ISHDataSource, InterfaceID As Guid) As DataTable
        ' Each CP instance comes with the Name of the PIDX row that has both the same UID and the
        ' same HID. A CP without such a PIDX row gets a NULL Name.
        Dim sSql As String = "SELECT cp.*, pidx.Name from @schema.OD_CONNECTIONPOINT_INSTANCES as cp" & vbNewLine
        sSql &= "LEFT JOIN @schema.PIDX as pidx on pidx.UID=cp.UID and pidx.HID=cp.HID" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_INTERFACE_INSTANCES as int on int.UID=cp.INT_INS_UID" & vbNewLine
        sSql &= "WHERE int.UID='" & InterfaceID.ToString & "'" & vbNewLine
        ' Sorting by Portnummer puts ports in the order CreateCPInstances numbered them: 1, 2, 3,
        ' and so on.
        sSql &= "ORDER BY cp.Portnummer"

        Return ds.RunQuery(PrepareSql(sSql))
    End Function

    Public Shared Function SelectElement(ds As ISHDataSource, InterfaceID As Guid) As DataRow
        ' The PIDX row of the element that owns the interface instance. The subquery again
        ' compares with "=", so one interface UID gives one HID.
        Dim sSql As String = "SELECT * from @schema.PIDX WHERE HID=(SELECT ElementHID from @schema.OD_INTERFACE_INSTANCES WHERE UID='" & InterfaceID.ToString & "')"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sSql))
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If

        ' Nothing when the interface is unknown or its element has no PIDX row.
        Return Nothing
    End Function
    ''' <summary>
    ''' Lädt das Medium welches an ein CP und im Schema angehängt ist
    ''' </summary>
    Public Shared Function SelectMediumInstance(ds As ISHDataSource, CPID As Guid, Schema As Guid) As DataTable
        ' Returns the medium instances that have an assignment row for this CP and belong to the
        ' given schema. The LEFT JOIN is narrowed by the WHERE on ass.CP_UID.
        Dim sSql As String = "SELECT med.* from @schema.OD_MEDIUM_INSTANCES as med" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as ass on ass.MEDIUM_UID=med.UID" & vbNewLine
        sSql &= "WHERE ass.CP_UID=@cpid AND med.Schema_UID=@sid"

        Return ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@cpid", CPID), ds.GetNewParameter("@sid", Schema)})
    End Function

    ''' <summary>
    ''' Returns a DataRowView from DefaultView rather than the DataRow, for callers that bind or
    ''' edit through a view. The view starts out in the table's row order, so index 0 is the first
    ''' row.
    ''' </summary>
    Public Shared Function SelectMediumInstanceByID(ds As ISHDataSource, MediumInstanceID As Guid) As DataRowView
        Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.OD_MEDIUM_INSTANCES WHERE UID='" & MediumInstanceID.ToString & "'"))
        If dt.Rows.Count > 0 Then
            Return dt.DefaultView(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' All medium definitions, unfiltered. SelectMedien returns the same rows.
    ''' </summary>
    Public Shared Function SelectMediumDefinitions(ds As ISHDataSource) As DataTable
        Dim sSql As String = "SELECT * FROM @schema.OD_MEDIUM_DEFINITIONS"
        Return ds.RunQuery(PrepareSql(sSql))
    End Function

    ''' <summary>
    ''' Lädt ein cp in einem ander Element welches an ein Medium angehängt ist 
    ''' </summary>
    Public Shared Function SelectOppositeCPInstance(ds As ISHDataSource, MediumID As Guid, CPID As Guid, Schema As Guid) As DataTable
        ' Finds the CPs on the other end of a medium. The subquery reads this CP's Sink flag on
        ' the medium, and rows are kept whose Source equals it, excluding this CP itself.
        Dim sSql As String = "SELECT cp.*, pidx.Name from @schema.OD_CONNECTIONPOINT_INSTANCES as cp" & vbNewLine
        sSql &= "LEFT JOIN @schema.PIDX as pidx on pidx.UID=cp.UID and pidx.HID=cp.HID" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as ass on ass.CP_UID=cp.CP_UID" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_MEDIUM_INSTANCES as med on med.UID=ass.MEDIUM_UID" & vbNewLine
        ' Example: CreateConnection stores the source side with Source=1, Sink=0. For a source CP
        ' the subquery returns 0, so rows with Source=0 are kept, which are the sink side. For a
        ' sink CP the subquery returns 1, so the source rows are kept.
        sSql &= "WHERE med.Schema_UID='" & Schema.ToString & "' AND ass.MEDIUM_UID = '" & MediumID.ToString & "' AND ass.CP_UID <> '" & CPID.ToString & "' AND ass.Source=(SELECT Sink FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN" & vbNewLine
        sSql &= "WHERE MEDIUM_UID='" & MediumID.ToString & "' AND CP_UID='" & CPID.ToString & "')"

        Return ds.RunQuery(PrepareSql(sSql))
    End Function
    ''' <summary>
    ''' Gibt zurück wie viele Anschlüsse einem cp zugewiesen sin
    ''' </summary>
    Public Shared Function SelectCPLast(ds As ISHDataSource, CPID As Guid) As Integer
        ' Reads Last from the interface-CP assignment matching this CP's definition (DefID) within
        ' its interface instance's definition (DefUID). ISNULL turns a missing or NULL Last into
        ' 1, so CPs with no stored Last count as single-port.
        Dim sSql As String = "SELECT ISNULL(ass.Last,1) FROM @schema.OD_CONNECTIONPOINT_INSTANCES as cp" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_INTERFACE_INSTANCES as intf on intf.UID=cp.INT_INS_UID" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_INTERFACECP_ASSIGN as ass on ass.CP_UID=cp.DefID AND ass.INTERFACE_UID=intf.DefUID" & vbNewLine
        sSql &= "WHERE cp.CP_UID='" & CPID.ToString & "'"

        ' GetValue's scalar result is returned as Integer. If no CP row matches, the result
        ' depends on what GetValue returns when a query has no rows.
        Return ds.GetValue(PrepareSql(sSql))
    End Function
    Public Shared Function CreateInterfaceInstance(ds As ISHDataSource, InterfaceDefID As Guid, ElementHID As String, Remark As String, Name As String) As Guid
        ' The new row's UID is created here and returned, so the caller can create CP instances
        ' under it, as CreateElementAssignConnections does.
        Dim sSql As String = "INSERT INTO @schema.OD_INTERFACE_INSTANCES (UID, DefUID, ElementHID, Beschreibung, Name)" & vbNewLine
        sSql &= "VALUES (@uid, @defid, @hid, @rem, @name)"
        Dim NewID As Guid = Guid.NewGuid

        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@defid", InterfaceDefID))
        params.Add(ds.GetNewParameter("@hid", ElementHID))
        params.Add(ds.GetNewParameter("@rem", Remark))
        params.Add(ds.GetNewParameter("@name", Name))
        params.Add(ds.GetNewParameter("@uid", NewID))

        ' Remark and Name go in unchanged. A Nothing Remark or Name reaches the parameter as
        ' given.
        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
        Return NewID
    End Function
    Public Shared Sub CreateCPInstances(ds As ISHDataSource, CPDefID As Guid, Remark As String, InterfaceInsID As Guid, Anzahl As Integer, DefaultName As String, TypeID As Guid, ElementHID As String, Level As Integer, Startnummer As Integer, Passthrough As Boolean, userId As Integer)
        ' Anzahlcount is the port number written to each CP. It always starts at 1, whatever
        ' Startnummer is.
        Dim Anzahlcount As Integer = 1
        ' One batch per CP inserts its PIDX row (CHILDS 0, INTEND at the given Level, state
        ' ConnectionPoint), then its CP instance row with the same UID/HID, then marks the
        ' element's PIDX row as having children.
        Dim sSql As String = "INSERT INTO @schema.PIDX (UID, HID, HID_TYPEID, TYPE_UID, STATE, CHILDS, INTEND, CHUID, CHDAT, CRUID, CRDAT, NAME)" & vbNewLine
        sSql &= "VALUES (@uid, @hid, 1, @tid, @state, 0, @level, @userid, GETDATE(), @userid, GETDATE(), @name)" & vbNewLine & vbNewLine
        sSql &= "INSERT INTO @schema.OD_CONNECTIONPOINT_INSTANCES (CP_UID,DefID, Beschreibung, INT_INS_UID, UID, HID, Portnummer)" & vbNewLine
        sSql &= "VALUES (@cpid,@defid, @rem, @intid, @uid, @hid, @pnr)" & vbNewLine & vbNewLine
        ' The parent update repeats in every batch. Running it more than once gives the same
        ' result, so all CPs end up under a parent flagged CHILDS=1.
        sSql &= "UPDATE @schema.PIDX SET CHILDS=1 WHERE HID=@elhid"

        ' Runs Anzahl times, with numbers from Startnummer upward. If Anzahl is 0 or less, the
        ' loop does not run and nothing is written. Example: Startnummer 5, Anzahl 2 gives i = 5
        ' and 6.
        For i As Integer = Startnummer To Startnummer + Anzahl - 1
            ' Without passthrough, each number gives one CP. Example: DefaultName "P" and
            ' ElementHID "X" give names P5 and P6, HIDs X-P5 and X-P6, and port numbers 1 and 2.
            If Not Passthrough Then
                Dim params As New List(Of DbParameter)
                params.Add(ds.GetNewParameter("@defid", CPDefID))
                params.Add(ds.GetNewParameter("@rem", Remark))
                params.Add(ds.GetNewParameter("@intid", InterfaceInsID))
                params.Add(ds.GetNewParameter("@name", DefaultName & i.ToString))
                params.Add(ds.GetNewParameter("@uid", Guid.NewGuid))
                params.Add(ds.GetNewParameter("@hid", ElementHID & "-" & DefaultName & i.ToString))
                params.Add(ds.GetNewParameter("@tid", TypeID))
                params.Add(ds.GetNewParameter("@userid", userId))
                params.Add(ds.GetNewParameter("@elhid", ElementHID))
                params.Add(ds.GetNewParameter("@level", Level))
                params.Add(ds.GetNewParameter("@pnr", Anzahlcount))
                params.Add(ds.GetNewParameter("@state", PIDXEntryState.ConnectionPoint))
                params.Add(ds.GetNewParameter("@cpid", Guid.NewGuid))

                ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
            Else
                ' With passthrough, each number gives an A and a B CP that share one port number.
                ' Example: i=5 gives names P5A and P5B, with HIDs X-P5_A and X-P5_B. Only the HID
                ' puts an underscore before the letter.
                For j As Integer = 0 To 1
                    Dim params As New List(Of DbParameter)
                    params.Add(ds.GetNewParameter("@defid", CPDefID))
                    params.Add(ds.GetNewParameter("@rem", Remark))
                    params.Add(ds.GetNewParameter("@intid", InterfaceInsID))
                    params.Add(ds.GetNewParameter("@name", DefaultName & i.ToString & If(j = 0, "A", "B")))
                    params.Add(ds.GetNewParameter("@uid", Guid.NewGuid))
                    params.Add(ds.GetNewParameter("@hid", ElementHID & "-" & DefaultName & i.ToString & "_" & If(j = 0, "A", "B")))
                    params.Add(ds.GetNewParameter("@tid", TypeID))
                    params.Add(ds.GetNewParameter("@userid", userId))
                    params.Add(ds.GetNewParameter("@elhid", ElementHID))
                    params.Add(ds.GetNewParameter("@level", Level))
                    params.Add(ds.GetNewParameter("@pnr", Anzahlcount))
                    params.Add(ds.GetNewParameter("@state", PIDXEntryState.ConnectionPoint))
                    params.Add(ds.GetNewParameter("@cpid", Guid.NewGuid))

                    ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
                Next
            End If
            ' The counter goes up once per number, not once per row. Passthrough pairs therefore
            ' share a port, and CheckFreeCPs, which looks up one row per port, sees only one of
            ' each pair.
            Anzahlcount += 1
        Next
    End Sub

    Public Shared Function SelectMediumEditID(ds As ISHDataSource, MediumInstanceID As Guid) As Guid
        ' Follows the medium instance to its definition and reads Edit_UID there. The subquery has
        ' to give one DefUID.
        Dim sSql As String = "SELECT Edit_UID FROM @schema.OD_MEDIUM_DEFINITIONS WHERE UID=(SELECT DefUID FROM @schema.OD_MEDIUM_INSTANCES WHERE UID='" & MediumInstanceID.ToString & "')"

        Dim val As Object = ds.GetValue(PrepareSql(sSql))
        ' Nothing converts to the default Guid, so a missing value comes back as Guid.Empty.
        If val Is Nothing Then Return Nothing

        Return CType(val, Guid)
    End Function
    ''' <summary>
    ''' Prüfen ob ein CP an ein medium angebunden werden kann
    ''' </summary>
    Public Shared Function ValidateMediumCP(ds As ISHDataSource, CPID As Guid, MediumDefID As Guid) As Boolean
        ' True when the CP instance's definition has an assignment row for the medium definition,
        ' meaning that medium may be attached to this kind of CP.
        Dim sSql As String = "SELECT * FROM @schema.OD_CPMEDIUM_DEFINITIONS_ASSIGN WHERE CP_UID=(SELECT DefID FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE CP_UID='" & CPID.ToString & "') AND MEDIUM_UID='" & MediumDefID.ToString & "'"
        Return ds.RunQuery(PrepareSql(sSql)).Rows.Count > 0
    End Function
    ''' <summary>
    ''' Prüft ob eine Verbindung erstellt werden kann
    ''' </summary>
    Public Shared Function ValidateConnection(ds As ISHDataSource, SourceCPID As Guid, SinkCPID As Guid, MediumDefID As Guid) As Boolean
        ' frei becomes True only if both the source and the sink CP definitions are allowed on the
        ' medium definition.
        Dim frei As Boolean = False
        Dim sSql As String = "SELECT * FROM @schema.OD_CPMEDIUM_DEFINITIONS_ASSIGN WHERE CP_UID=(SELECT DefID FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE CP_UID='" & SourceCPID.ToString & "') AND MEDIUM_UID='" & MediumDefID.ToString & "'"
        ' Rows.Count is used as a Boolean here: any non-zero count passes, and zero skips the sink
        ' check, so frei stays False.
        If ds.RunQuery(PrepareSql(sSql)).Rows.Count Then
            ' The sink query is the source query with the source CP id text swapped for the
            ' sink's. All the other clauses stay the same.
            sSql = sSql.Replace(" CP_UID='" & SourceCPID.ToString & "'", " CP_UID='" & SinkCPID.ToString & "'")
            frei = ds.RunQuery(PrepareSql(sSql)).Rows.Count > 0
        End If

        ' Last is each CP's port count from its interface assignment. The branches below choose a
        ' rule from the two values.
        Dim SourceLast As Integer = SelectCPLast(ds, SourceCPID)
        Dim SinkLast As Integer = SelectCPLast(ds, SinkCPID)

        ' Example: SourceLast=1 and SinkLast=3 need frei, and also need 3 consecutive free ports
        ' starting at the source CP. Both 1, or one 1 and the other 0, fall through to frei.
        If SourceLast = 1 OrElse SinkLast = 1 Then
            If Not frei Then Return False

            'Wenn nur einer die 1 hat dann überpfüfen wie viele freie Anschlüsse es hat
            If SourceLast = 1 AndAlso SinkLast > 1 Then
                ' CheckFreeCPs returns either all the requested ports or an empty list, so
                ' comparing the count with SinkLast is true only when every port is present and
                ' unconnected.
                Return CheckFreeCPs(ds, SourceCPID, SinkLast).Count = SinkLast
            ElseIf SinkLast = 1 AndAlso SourceLast > 1 Then
                Return CheckFreeCPs(ds, SinkCPID, SourceLast).Count = SourceLast
            Else
                Return frei
            End If
        ElseIf SourceLast = 0 AndAlso SinkLast = 0 Then
            Return True
        End If

        ' Every other mix of counts is rejected, for example both above 1, or 0 against more than
        ' 1.
        Return False
    End Function
    ''' <summary>
    ''' überprüfen ob auf einem cp "Last" anderen cp noch nicht angebunden sind
    ''' </summary>
    Public Shared Function CheckFreeCPs(ds As ISHDataSource, FirstCPID As Guid, Last As Integer) As List(Of Guid)
        ' Looks at Last consecutive ports on the same interface instance, starting with the given
        ' CP's own port. Example: port 2 and Last 3 check ports 2, 3 and 4. The result includes
        ' FirstCPID.
        Dim cp1 As DataRow = SelectCPInstance(ds, FirstCPID)

        Dim cp2 As DataRow
        Dim freeCPs As New List(Of Guid)
        ' The loop bounds come from cp1's Portnummer. A DBNull port number makes the conversion to
        ' Integer throw.
        For i As Integer = cp1("Portnummer") To cp1("Portnummer") + (Last - 1)
            cp2 = SelectCPInstance(ds, cp1("INT_INS_UID"), i)

            ' If one port is missing or already on a medium, the whole result is empty. This
            ' all-or-nothing result is what ValidateConnection and CreateConnection depend on.
            If cp2 Is Nothing OrElse IsConnected(ds, New ElementNode(cp2("CP_UID").ToString, "", ElementType.Connectionpoint, Nothing, Guid.Empty)) Then
                Return New List(Of Guid)
            End If

            freeCPs.Add(cp2("CP_UID"))
        Next

        Return freeCPs
    End Function
    ''' <summary>
    ''' liefert das CP instance dataset
    ''' </summary>
    Public Shared Function SelectCPInstance(ds As ISHDataSource, CPID As Guid) As DataRow
        ' Indexes Rows(0) directly, so an unknown CP id throws instead of returning Nothing.
        Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE CP_UID='" & CPID.ToString & "'")).Rows(0)
    End Function
    Public Shared Function SelectCPInstance(ds As ISHDataSource, INT_INS_ID As Guid, Portnummer As Integer) As DataRow
        ' Returns the CP at one port of one interface instance. For passthrough A/B pairs that
        ' share a port, it is whichever row the query returns first.
        Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE INT_INS_UID='" & INT_INS_ID.ToString & "' AND Portnummer=" & Portnummer))
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Connection test by node kind: a CP or a medium is connected if any assignment row names it,
    ''' and an element is connected if any CP of its interface instances has one.
    ''' </summary>
    Public Shared Function IsConnected(ds As ISHDataSource, Element As ElementNode) As Boolean
        Select Case Element.ElementType
            Case ElementType.Connectionpoint
                Dim sSql As String = "SELECT count(*) FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN WHERE CP_UID=@id"
                ' Element.ID is passed as the parameter value as it is. For CPs and media the
                ' query expects a CP_UID or MEDIUM_UID.
                Return CInt(ds.GetValue(PrepareSql(sSql), {ds.GetNewParameter("@id", Element.ID)})) > 0
            Case ElementType.Medium
                Dim sSql As String = "SELECT count(*) FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN WHERE MEDIUM_UID=@id"
                Return CInt(ds.GetValue(PrepareSql(sSql), {ds.GetNewParameter("@id", Element.ID)})) > 0
            Case ElementType.Element
                Dim HasCP As Boolean = False
                ' For element nodes, ID is used as the element HID to find the interface
                ' instances.
                Dim dt As DataTable = SelectInterfaceInstances(ds, Element.ID)

                For Each drInt As DataRow In dt.Rows
                    Dim sSql As String = "SELECT Count(*) FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN WHERE CP_UID in (SELECT CP_UID FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE INT_INS_UID='" & drInt("UID").ToString & "')"
                    ' Each interface instance needs its own count query. The loop returns as soon
                    ' as one finds an assignment, so the OrElse never has to combine two true
                    ' values.
                    HasCP = HasCP OrElse CInt(ds.GetValue(PrepareSql(sSql))) > 0
                    If HasCP Then Return True
                Next
                Return False
            Case Else
                ' Node kinds other than CP, medium and element always count as not connected.
                Return False
        End Select
    End Function
    Public Shared Function AreCPsConnected(ds As ISHDataSource, CP1ID As Guid, CP2ID As Guid) As Boolean
        ' True when some medium has assignment rows for both CPs, whichever is source or sink.
        Dim sSql As String = "SELECT Count(*) FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN WHERE CP_UID = '" & CP1ID.ToString & "' AND MEDIUM_UID in" & vbNewLine
        sSql &= "(SELECT MEDIUM_UID FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN WHERE CP_UID = '" & CP2ID.ToString & "' )"
        Return CInt(ds.GetValue(PrepareSql(sSql))) > 0
    End Function

    ''' <summary>
    ''' The same test as the element branch of IsConnected, but taking the HID directly instead of
    ''' an ElementNode.
    ''' </summary>
    Public Shared Function IsElementConnected(ds As ISHDataSource, ElementHID As String) As Boolean
        Dim HasCP As Boolean = False
        Dim dt As DataTable = SelectInterfaceInstances(ds, ElementHID)

        For Each drInt As DataRow In dt.Rows
            Dim sSql As String = "SELECT Count(*) FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN WHERE CP_UID in (SELECT CP_UID FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE INT_INS_UID='" & drInt("UID").ToString & "')"
            HasCP = HasCP OrElse CInt(ds.GetValue(PrepareSql(sSql))) > 0
            If HasCP Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' checks if interface connections of two elements with a given interface def exist
    ''' </summary>
    Public Shared Function AreElementsConnected(ds As ISHDataSource, SourceHID As String, SinkHID As String, InterfaceDefID As Guid) As Boolean
        ' The join chain goes: source interface instance, its CPs, their medium assignments
        ' (med1), the other CPs on each medium (med2), those CPs' interface instances, and their
        ' element.
        Dim sSql As String = "select * from @schema.OD_INTERFACE_INSTANCES as intins1" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins1 on cpins1.INT_INS_UID=intins1.UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_DEFINITIONS as cpdef1 on cpdef1.UID=cpins1.DefID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx1 on pidx1.UID=cpins1.uid and pidx1.HID=cpins1.hid" & vbNewLine
        sSql &= "right join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med1 on med1.CP_UID=cpins1.CP_UID" & vbNewLine
        ' The condition med2.CP_UID <> cpins1.CP_UID pairs each CP only with the other ends of its
        ' medium, so an element does not match itself through its own CP.
        sSql &= "left join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med2 on med2.MEDIUM_UID=med1.MEDIUM_UID and med2.CP_UID<>cpins1.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins2 on cpins2.CP_UID=med2.CP_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx3 on pidx3.HID=cpins2.HID and pidx3.UID=cpins2.UID" & vbNewLine
        sSql &= "left join @schema.OD_INTERFACE_INSTANCES as intins2 on intins2.UID=cpins2.INT_INS_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx2 on pidx2.HID=intins2.ElementHID" & vbNewLine
        ' Both interface instances must have the same definition. Any resulting row means at least
        ' one medium links the source element's and the sink element's interfaces of that kind.
        sSql &= "where intins1.ElementHID=@source AND intins1.DefUID = '" & InterfaceDefID.ToString & "'" & vbNewLine
        sSql &= "AND intins2.ElementHID=@sink AND intins2.DefUID = '" & InterfaceDefID.ToString & "'"

        Dim dt As DataTable = ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@source", If(SourceHID, String.Empty)), ds.GetNewParameter("@sink", If(SinkHID, String.Empty))})
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Fügt eine Verbindung zwischen cp's ein
    ''' </summary>
    Public Shared Function CreateConnection(ds As ISHDataSource, SourceCPID As Guid, SinkCPID As Guid, Remark As String, Schema As Guid, MediumDef As DataRow) As List(Of Guid)
        ' Reads UID and Name from a medium definition row and passes them to the overload below. A
        ' DBNull in either makes the CType throw.
        Return CreateConnection(ds, SourceCPID, SinkCPID, Remark, Schema, CType(MediumDef("UID"), Guid), CType(MediumDef("Name"), String))
    End Function
    Public Shared Function CreateConnection(ds As ISHDataSource, SourceCPID As Guid, SinkCPID As Guid, Remark As String, Schema As Guid, MediumDefID As Guid, MediumDefName As String) As List(Of Guid)
        ' The medium instance is inserted in its own batch before its assignment rows, and every
        ' assignment row refers to its new id through @medid.
        Dim sSql As String = "INSERT INTO @schema.OD_MEDIUM_INSTANCES (UID, DefUID, Beschreibung, Name, Schema_UID)" & vbNewLine
        sSql &= "VALUES (@guid, @defid, @rem, @name, @sch)" & vbNewLine & vbNewLine
        Dim NewID As Guid = Guid.NewGuid

        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@defid", MediumDefID))
        params.Add(ds.GetNewParameter("@rem", Remark))
        params.Add(ds.GetNewParameter("@name", MediumDefName))
        params.Add(ds.GetNewParameter("@sch", Schema))
        params.Add(ds.GetNewParameter("@guid", NewID))

        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)

        Dim ConnectedCPs As New List(Of Guid)
        ' sSql is reused to build a second batch that holds only the assignment inserts.
        sSql = ""

        'überprüfen ob mehr als ein CP angeschlossen werden kann und falls ja alle freien CP finden
        'und die Verbindungen neu erstellen und die Anzahl Ports der CP's und asiignierte CP um 1 erhöhen 
        Dim SinkLast As Integer = SelectCPLast(ds, SinkCPID)
        ' If the sink takes one port, only the source CP is assigned, flagged Source=1, Sink=0. If
        ' the sink takes more, one source row is written for each free port from CheckFreeCPs.
        If SinkLast <= 1 Then
            sSql &= "INSERT INTO @schema.OD_CPMEDIUM_INSTANCES_ASSIGN (CP_UID, MEDIUM_UID, Source, Sink)" & vbNewLine
            sSql &= "VALUES (@source, @medid, 1, 0)" & vbNewLine & vbNewLine
            ConnectedCPs.Add(SourceCPID)
        Else
            ' Example: source at port 3 and SinkLast=2 assign ports 3 and 4. If port 4 is already
            ' connected, the list is empty, no source rows are written, and the medium instance
            ' still exists.
            Dim newCPs As List(Of Guid) = CheckFreeCPs(ds, SourceCPID, SinkLast)
            ConnectedCPs.AddRange(newCPs)
            For Each cp As Guid In newCPs
                sSql &= "INSERT INTO @schema.OD_CPMEDIUM_INSTANCES_ASSIGN (CP_UID, MEDIUM_UID, Source, Sink)" & vbNewLine
                ' Fan-out CP ids are written into the SQL as Guid text. The original source CP is
                ' reached through @source only in the single-port branch.
                sSql &= "VALUES ('" & cp.ToString & "', @medid, 1, 0)" & vbNewLine & vbNewLine
            Next
        End If


        ' The sink side mirrors the source side: the source's Last decides whether only the sink
        ' CP or a block of free ports starting at the sink is flagged Source=0, Sink=1.
        Dim SourceLast As Integer = SelectCPLast(ds, SourceCPID)
        If SourceLast <= 1 Then
            sSql &= "INSERT INTO @schema.OD_CPMEDIUM_INSTANCES_ASSIGN (CP_UID, MEDIUM_UID, Source, Sink)" & vbNewLine
            sSql &= "VALUES (@sink, @medid, 0, 1)"
        Else
            Dim newCPs As List(Of Guid) = CheckFreeCPs(ds, SinkCPID, SourceLast)
            For Each cp As Guid In newCPs
                sSql &= "INSERT INTO @schema.OD_CPMEDIUM_INSTANCES_ASSIGN (CP_UID, MEDIUM_UID, Source, Sink)" & vbNewLine
                sSql &= "VALUES ('" & cp.ToString & "', @medid, 0, 1)"
            Next
        End If

        ' The three parameters are supplied whether or not the built batch uses @source or @sink.
        params = New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@source", SourceCPID))
        params.Add(ds.GetNewParameter("@sink", SinkCPID))
        params.Add(ds.GetNewParameter("@medid", NewID))

        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)

        ' Only the source-side CPs are returned. Sink-side ports assigned through the fan-out are
        ' not in the list.
        Return ConnectedCPs
    End Function

    ''' <summary>
    ''' All schema rows. A schema Guid is what CreateConnection and SelectMediumInstance filter
    ''' medium instances by.
    ''' </summary>
    Public Shared Function SelectSchemata(ds As ISHDataSource) As DataTable
        Dim sSql As String = "SELECT * FROM @schema.OD_SCHEMA"
        Return ds.RunQuery(PrepareSql(sSql))
    End Function
    Public Shared Function SelectView(ds As ISHDataSource) As DataTable
        Dim sSql As String = "SELECT * FROM @schema.OD_SCHEMA_VIEWS"
        Return ds.RunQuery(PrepareSql(sSql))
    End Function
    ''' <summary>
    ''' Guid.Empty means a new view: a UID is created and the row inserted with name and schema. Any
    ''' other id only updates RootElementID.
    ''' </summary>
    Public Shared Function SaveView(ds As ISHDataSource, ViewID As Guid, HIDs As String, Schema As Guid, Name As String) As Guid
        Dim sSql As String = ""
        If ViewID = Guid.Empty Then
            sSql = "INSERT INTO @schema.OD_SCHEMA_VIEWS (UID, RootElementID, Name, Schema_UID) VALUES (@uid, @hids, @name, @sch)"
            ViewID = Guid.NewGuid
        Else
            ' Name and schema parameters are still added below. The update text uses only @hids
            ' and @uid, so renaming a view or moving it to another schema has no effect through
            ' this path.
            sSql = "UPDATE @schema.OD_SCHEMA_VIEWS SET RootElementID=@hids WHERE UID=@uid"
        End If
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@uid", ViewID))
        params.Add(ds.GetNewParameter("@hids", HIDs))
        params.Add(ds.GetNewParameter("@name", Name))
        params.Add(ds.GetNewParameter("@sch", Schema))
        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)

        ' Returns the id that was used, including the new one, so the caller can update that view
        ' later.
        Return ViewID
    End Function

    Public Shared Function SelectAssignedTypes(ds As ISHDataSource) As DataTable
        ' One row for each distinct combination of type, element and interface instance name. LEFT
        ' JOINs keep interface instances whose element or type is missing, with NULLs in those
        ' columns.
        Dim sSql As String = "select distinct typ.TYPE_UID, typ.NAME as TYPENAME, pidx.NAME, pidx.HID, interface.Name as Interfacename from @schema.OD_INTERFACE_INSTANCES as interface" & vbNewLine
        sSql &= "LEFT JOIN @schema.PIDX as pidx on pidx.HID=interface.ElementHID" & vbNewLine
        sSql &= "LEFT JOIN @schema.[TYPES] as typ on typ.TYPE_UID=pidx.TYPE_UID" & vbNewLine
        sSql &= "order by typ.TYPE_UID, interface.Name"

        Return ds.RunQuery(PrepareSql(sSql))
    End Function
    Public Shared Function SelectAssignedCPs(ds As ISHDataSource) As DataTable
        ' Gets a port number from each connected CP's PIDX name by removing the prefix and any A
        ' or B, then converting to int. Example: prefix "P" and name "P12B" give "12", which
        ' becomes 12. A remainder that is not a number makes the conversion fail.
        Dim sSql As String = "select distinct cpdef.DefaultInstanceName, Convert(int,REPLACE(REPLACE(REPLACE(pidx.name,cpdef.DefaultInstanceName,''),'A',''),'B','')) as number from @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as ass" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_CONNECTIONPOINT_INSTANCES as cpins on cpins.CP_UID=ass.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_DEFINITIONS as cpdef on cpdef.UID=cpins.DefID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx on pidx.UID=cpins.uid and pidx.HID=cpins.hid" & vbNewLine
        ' Only CPs that appear in assignment rows are listed, so the result shows which numbers
        ' per prefix are in use, sorted numerically.
        sSql &= "order by cpdef.DefaultInstanceName, number"

        Return ds.RunQuery(PrepareSql(sSql))
    End Function

    Public Shared Function SelectConnectedElements(ds As ISHDataSource, ElementHID As String) As DataTable
        ' The cp label is rebuilt as prefix plus the number converted to int and back, which drops
        ' leading zeros. Example: "P07" becomes "P7". The row also gives the connected element's
        ' HID and the SERIALNR of the far CP's PIDX row.
        Dim sSql As String = "select cpdef1.DefaultInstanceName + Convert(varchar,Convert(int,REPLACE(pidx1.name,cpdef1.DefaultInstanceName,''))) as cp, pidx2.HID, pidx3.SERIALNR from @schema.OD_INTERFACE_INSTANCES as intins1" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins1 on cpins1.INT_INS_UID=intins1.UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_DEFINITIONS as cpdef1 on cpdef1.UID=cpins1.DefID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx1 on pidx1.UID=cpins1.uid and pidx1.HID=cpins1.hid" & vbNewLine
        ' The RIGHT JOIN on assignments, followed by the WHERE on intins1, leaves only this
        ' element's CPs that have a medium.
        sSql &= "right join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med1 on med1.CP_UID=cpins1.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med2 on med2.MEDIUM_UID=med1.MEDIUM_UID and med2.CP_UID<>cpins1.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins2 on cpins2.CP_UID=med2.CP_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx3 on pidx3.HID=cpins2.HID and pidx3.UID=cpins2.UID" & vbNewLine
        sSql &= "left join @schema.OD_INTERFACE_INSTANCES as intins2 on intins2.UID=cpins2.INT_INS_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx2 on pidx2.HID=intins2.ElementHID" & vbNewLine
        sSql &= "where intins1.ElementHID=@hid"

        Return ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@hid", If(ElementHID, String.Empty))})
    End Function
    ''' <summary>
    ''' lädt die mit einem element verbundenen elemente
    ''' </summary>
    Public Shared Function SelectConnectedElements(ds As ISHDataSource, ElementHID As String, Children As Boolean) As DataTable
        Dim sSql As String = "select pidx2.*,intins1.Name as IFName from @schema.OD_INTERFACE_INSTANCES as intins1" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins1 on cpins1.INT_INS_UID=intins1.UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_DEFINITIONS as cpdef1 on cpdef1.UID=cpins1.DefID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx1 on pidx1.UID=cpins1.uid and pidx1.HID=cpins1.hid" & vbNewLine

        sSql &= "right join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med1 on med1.CP_UID=cpins1.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med2 on med2.MEDIUM_UID=med1.MEDIUM_UID and med2.CP_UID<>cpins1.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins2 on cpins2.CP_UID=med2.CP_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx3 on pidx3.HID=cpins2.HID and pidx3.UID=cpins2.UID" & vbNewLine
        sSql &= "left join @schema.OD_INTERFACE_INSTANCES as intins2 on intins2.UID=cpins2.INT_INS_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx2 on pidx2.HID=intins2.ElementHID" & vbNewLine
        sSql &= "where intins1.ElementHID=@hid"

        Return ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@hid", If(ElementHID, String.Empty))})
    End Function
    ''' <summary>
    ''' lädt die mit einer gegebenen HID liste verbundenen elemente
    ''' </summary>
    Public Shared Function SelectConnectedElementsFromHIDs(ds As ISHDataSource, ElementHIDsSQLIN As String) As DataTable
        ' HID1 tells which element of the list a row belongs to, because many source elements are
        ' queried at once. IFName here comes from the interface definition, not the instance.
        Dim sSql As String = "select element.HID as HID1, pidx2.*,intdef.Name as IFName from @schema.OD_INTERFACE_INSTANCES as intins1" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins1 on cpins1.INT_INS_UID=intins1.UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_DEFINITIONS as cpdef1 on cpdef1.UID=cpins1.DefID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx1 on pidx1.UID=cpins1.uid and pidx1.HID=cpins1.hid" & vbNewLine

        sSql &= "right join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med1 on med1.CP_UID=cpins1.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med2 on med2.MEDIUM_UID=med1.MEDIUM_UID and med2.CP_UID<>cpins1.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins2 on cpins2.CP_UID=med2.CP_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx3 on pidx3.HID=cpins2.HID and pidx3.UID=cpins2.UID" & vbNewLine
        sSql &= "left join @schema.OD_INTERFACE_INSTANCES as intins2 on intins2.UID=cpins2.INT_INS_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx2 on pidx2.HID=intins2.ElementHID" & vbNewLine
        sSql &= "left join @schema.PIDX as element on intins1.ElementHID = element.HID" & vbNewLine
        sSql &= "left join @schema.OD_INTERFACE_DEFINITIONS as intdef on intins1.DefUID = intdef.UID" & vbNewLine

        ' ElementHIDsSQLIN is put into the IN list as it is, so the caller must pass a ready SQL
        ' list of quoted HIDs, for example 'A','B'.
        sSql &= "where intins1.ElementHID in (" & ElementHIDsSQLIN & ")"

        Return ds.RunQuery(PrepareSql(sSql))
    End Function

    ''' <summary>
    ''' Lösch eine verbindung
    ''' </summary>
    Public Shared Function DeleteConnection(ds As ISHDataSource, Medium As Guid) As List(Of Guid)
        ' The CP ids are read before the delete, because afterwards their assignment rows no
        ' longer exist to say which CPs the medium joined.
        Dim CPs As List(Of Guid) = SelectConnectedCPs(ds, Medium)
        ' Assignments are deleted before the medium instance they refer to, and both statements
        ' run as one batch.
        Dim sSql As String = "DELETE FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN WHERE MEDIUM_UID='" & Medium.ToString & "'" & vbNewLine
        sSql &= "DELETE FROM @schema.OD_MEDIUM_INSTANCES WHERE UID='" & Medium.ToString & "'"

        ds.ExcecuteNonQuery(PrepareSql(sSql))

        Return CPs
    End Function
    ''' <summary>
    ''' lädt die mit einem medium verbundenen cp
    ''' </summary>
    Public Shared Function SelectConnectedCPs(ds As ISHDataSource, Medium As Guid) As List(Of Guid)
        ' An unknown medium or one with no assignments gives an empty list, never Nothing.
        Dim sSql As String = "SELECT * FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN WHERE MEDIUM_UID='" & Medium.ToString & "'"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sSql))

        If dt.Rows.Count > 0 Then
            Dim CPs As New List(Of Guid)
            For Each dr As DataRow In dt.Rows
                CPs.Add(dr("CP_UID"))
            Next

            Return CPs
        Else
            Return New List(Of Guid)
        End If
    End Function
    ''' <summary>
    ''' trennt alle verbindungen von einem Element (hid)
    ''' </summary>
    Public Shared Function DisconnectElement(ds As ISHDataSource, ElementHID As String) As List(Of Guid)
        ' Collects each medium attached to any CP of any interface instance of the element.
        ' DISTINCT means each medium is deleted once even if several of the element's CPs share
        ' it.
        Dim sSQL As String = "SELECT distinct cpm.MEDIUM_UID FROM @schema.OD_INTERFACE_INSTANCES as inf" & vbNewLine
        sSQL &= "LEFT JOIN @schema.OD_CONNECTIONPOINT_INSTANCES as cp on inf.Uid = cp.INT_INS_UID" & vbNewLine
        sSQL &= "LEFT JOIN @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as cpm on cp.CP_Uid = cpm.CP_UID" & vbNewLine
        ' "cpm.CP_UID IS NOT NULL" drops CPs the LEFT JOIN found no assignment for.
        sSQL &= "WHERE inf.ElementHID = @hid AND cpm.CP_UID IS NOT NULL"

        Dim disconnectedCPs As New List(Of Guid)
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sSQL), {ds.GetNewParameter("@hid", If(ElementHID, String.Empty))})
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                'alle suchen und Connections löschen
                disconnectedCPs.AddRange(DeleteConnection(ds, dr("MEDIUM_UID")))
            Next
        End If

        Return disconnectedCPs
    End Function
    ''' <summary>
    ''' löscht eine instanz mit allen cp's
    ''' </summary>
    Public Shared Sub DeleteInstance(ds As ISHDataSource, ElementHID As String)
        ' Each interface instance of the element is removed together with its CPs.
        For Each drCP As DataRow In SelectInterfaceInstances(ds, ElementHID).Rows
            Dim sSql As String = "DELETE FROM @schema.OD_INTERFACE_INSTANCES WHERE UID='" & drCP("UID").ToString & "'" & vbNewLine & vbNewLine
            sSql &= "DELETE FROM @schema.PIDX WHERE HID in (SELECT HID FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE INT_INS_UID='" & drCP("UID").ToString & "')" & vbNewLine & vbNewLine
            sSql &= "DELETE FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE INT_INS_UID='" & drCP("UID").ToString & "'" & vbNewLine & vbNewLine

            ds.ExcecuteNonQuery(PrepareSql(sSql))
        Next
    End Sub
    ''' <summary>
    ''' Kopiert die "standardzuweisung" von einem element auf ein anderes (Schema ist hier fix Nr.1)
    ''' </summary>
    Public Shared Sub CopyElementAssignConnections(ds As ISHDataSource, sourceHid As String, targetHid As String, userId As Integer)
        ' Reads every element standard-connected to the source and connects the target to each,
        ' with the target as parent.
        Dim dt As DataTable
        dt = DBLayerCPS.SelectStandardConnectedElements(ds, sourceHid)
        ' The null-conditional gives Nothing when dt is Nothing, and comparing Nothing with 0 is
        ' not True, so a missing table skips the loop.
        If dt?.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                CreateElementAssignConnections(ds, targetHid, dr("HID").ToString, userId)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Erstellt ein cp Objekt und ein Interface falls es nicht da ist und verbindet alle cps vom parent mit dem child
    ''' Nur verwenden wenn auch garantiert alle contained elements angehängt werden!!!
    ''' </summary>
    Public Shared Function CreateElementAssignConnections(ds As ISHDataSource, parenthid As String, childHid As String, userId As Integer) As Boolean
        ' The parent gets a standard interface and CP when it has none. The child is expected to
        ' have one already. Without it, GetCPID returns Guid.Empty, nothing is connected, and the
        ' result is False.
        Dim result As Boolean = False

        If Not DBLayerCPS.ExistsInterfaceInstance(ds, FixedGUIDs.Standard_Zuweisung_Interface_DefID, parenthid) Then
            Dim intid = DBLayerCPS.CreateInterfaceInstance(ds, FixedGUIDs.Standard_Zuweisung_Interface_DefID, parenthid, String.Empty, Standard_Zuweisung_Interface_Name)
            ' Creates exactly one CP, starting at 1, without passthrough, one level below the
            ' parent's HID level. It gets port 1, which GetCPID reads.
            DBLayerCPS.CreateCPInstances(ds, FixedGUIDs.Standard_Zuweisung_CP_DefID, "", intid, 1, Standard_Zuweisung_CP_Name, FixedGUIDs.Standard_Zuweisung_CP_TypeID, parenthid, New HID(parenthid).Level + 1, 1, False, userId)
        End If

        ' Both CPs come from port 1 of their element's standard interface instance.
        Dim cp1 As Guid = DBLayerCPS.GetCPID(ds, parenthid)
        Dim cp2 As Guid = DBLayerCPS.GetCPID(ds, childHid)

        If cp1 <> Guid.Empty AndAlso cp2 <> Guid.Empty Then
            ' The parent's CP is the source and the child's is the sink. Neither
            ' ValidateConnection nor an existing-connection check runs first, so calling this
            ' twice creates two media.
            DBLayerCPS.CreateConnection(ds, cp1, cp2, "", FixedGUIDs.Standard_Zuweisung_Schema, FixedGUIDs.Standard_Zuweisung_Medium_DefID, Standard_Zuweisung_Medium_Name)
            result = True
        End If

        Return result

    End Function
    Public Shared Function GetEntryHID(Entry As PIDXEntry) As String
        ' View entries can carry the HID of the element they show in OriginalHID. When it is not
        ' empty it is used instead of the entry's own HID.
        If TypeOf Entry Is PIDXViewEntry AndAlso CType(Entry, PIDXViewEntry).OriginalHID <> String.Empty Then
            Return CType(Entry, PIDXViewEntry).OriginalHID
        Else
            Return Entry.HID.ToString
        End If
    End Function
    ''' <summary>
    ''' holt die cp ID von einem Element
    ''' </summary>
    Public Shared Function GetCPID(ds As ISHDataSource, Entry As PIDXEntry) As Guid
        Return GetCPID(ds, GetEntryHID(Entry))
    End Function
    ''' <summary>
    ''' holt die cp id von einer hid
    ''' </summary>
    Public Shared Function GetCPID(ds As ISHDataSource, hid As String) As Guid
        ' The standard CP is the port-1 CP of the element's standard interface instance.
        ' Guid.Empty means there is no such interface or port.
        Dim intIns As DataRow = SelectInterfaceInstance(ds, hid, FixedGUIDs.Standard_Zuweisung_Interface_DefID)
        If intIns IsNot Nothing Then
            Dim cpIns As DataRow = SelectCPInstance(ds, intIns("UID"), 1)
            ' CP_UID is returned, not the row UID. CreateConnection and the assignment table use
            ' CP_UID.
            If cpIns IsNot Nothing Then Return cpIns("CP_UID")
        End If

        Return Guid.Empty
    End Function

    ''' <summary>
    ''' Interface definitions are stored once per type, so DISTINCT on Name and Beschreibung turns
    ''' them into one row per logical interface.
    ''' </summary>
    Public Shared Function SelectInterfaceDefinitions(ds As ISHDataSource) As DataTable
        Return ds.RunQuery(PrepareSql("SELECT DISTINCT Name, Beschreibung FROM @schema.OD_INTERFACE_DEFINITIONS"))
    End Function
    Public Shared Function SelectTypesFromInterface(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String) As DataTable
        ' Lists the types the named interface is defined for, with each definition's UID and
        ' Passthrough flag. Only types in groups whose name starts with "CM" are included.
        Dim sSql As String = "SELECT ifdef.UID, typ.TYPE_UID, typ.NAME as Name, grp.NAME as Gruppe, ifdef.Passthrough FROM @schema.TYPES as typ" & vbNewLine
        sSql &= "LEFT JOIN @schema.TYPE_GROUPS as grp on grp.GROUP_UID=typ.GROUP_UID" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_INTERFACE_DEFINITIONS as ifdef on ifdef.Type_UID=typ.TYPE_UID" & vbNewLine
        sSql &= "WHERE ifdef.Name=@name AND ifdef.Beschreibung=@beschr" & vbNewLine
        sSql &= "AND grp.NAME like 'CM%'" & vbNewLine
        sSql &= "ORDER BY grp.GROUP_UID"

        Return ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@name", If(InterfaceName, String.Empty)), ds.GetNewParameter("@beschr", If(InterfaceBeschr, String.Empty))})
    End Function
    Public Shared Function SelectUnassignedTypesForInterface(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String) As DataTable
        ' The opposite of SelectTypesFromInterface: types in "CM" groups that have no definition
        ' row for this name and description yet.
        Dim sSql As String = "SELECT typ.TYPE_UID, typ.NAME as Name, grp.NAME as Gruppe FROM @schema.TYPES as typ" & vbNewLine
        sSql &= "LEFT JOIN @schema.TYPE_GROUPS as grp on grp.GROUP_UID=typ.GROUP_UID" & vbNewLine
        sSql &= "WHERE typ.TYPE_UID NOT IN (SELECT Type_UID FROM @schema.OD_INTERFACE_DEFINITIONS WHERE Name=@name AND  Beschreibung=@beschr)" & vbNewLine
        sSql &= "AND grp.NAME like 'CM%'" & vbNewLine
        sSql &= "ORDER BY grp.GROUP_UID"

        Return ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@name", If(InterfaceName, String.Empty)), ds.GetNewParameter("@beschr", If(InterfaceBeschr, String.Empty))})
    End Function
    Public Shared Function SelectConnectionPointsForInterface(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String, TypeID As Guid) As DataTable
        ' Returns the CP assignments of one interface definition, picked by name, description and
        ' type. Anzahl and Last default to 1 when NULL, as in SelectCPLast.
        Dim sSql As String = "SELECT ass.INTERFACE_UID,ass.CP_UID,ISNULL(Anzahl,1) as Anzahl,ISNULL(Last,1) as Last,def.* FROM @schema.OD_INTERFACECP_ASSIGN as ass" & vbNewLine
        sSql &= "LEFT JOIN @schema.OD_CONNECTIONPOINT_DEFINITIONS as def on def.UID=ass.CP_UID" & vbNewLine
        sSql &= "WHERE ass.INTERFACE_UID=(SELECT UID FROM @schema.OD_INTERFACE_DEFINITIONS WHERE Name=@name AND  Beschreibung=@beschr AND Type_UID='" & TypeID.ToString & "')"

        Return ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@name", If(InterfaceName, String.Empty)), ds.GetNewParameter("@beschr", If(InterfaceBeschr, String.Empty))})
    End Function
    Public Shared Sub AssignTypeToInterface(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String, TypeID As Guid)
        ' Assigning a type means inserting a new definition row with a new UID. Passthrough starts
        ' as the text 'False'.
        Dim sSql As String = "INSERT INTO @schema.OD_INTERFACE_DEFINITIONS (UID, Type_UID, Name, Beschreibung, Passthrough) VALUES(@uid, @tid, @name, @beschr, 'False')"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@uid", Guid.NewGuid))
        params.Add(ds.GetNewParameter("@tid", TypeID))
        params.Add(ds.GetNewParameter("@name", InterfaceName))
        params.Add(ds.GetNewParameter("@beschr", InterfaceBeschr))
        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub
    Public Shared Sub UnassignTypeToInterface(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String, TypeID As Guid)
        ' Removes only this type's definition row. Rows for other types with the same name and
        ' description stay.
        Dim sSql As String = "DELETE FROM @schema.OD_INTERFACE_DEFINITIONS WHERE Type_UID=@tid AND Name=@name AND Beschreibung=@beschr"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@tid", TypeID))
        params.Add(ds.GetNewParameter("@name", InterfaceName))
        params.Add(ds.GetNewParameter("@beschr", InterfaceBeschr))
        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub
    Public Shared Function SelectConnectionPointDefinitionsForAssign(ds As ISHDataSource, InterfaceID As Guid) As DataTable
        ' CP definitions that are not yet assigned to the given interface definition UID, offered
        ' for selection. Prefix is DefaultInstanceName renamed.
        Dim sSql As String = "SELECT UID, Name, Beschreibung, Input, Output, DefaultInstanceName as Prefix FROM @schema.OD_CONNECTIONPOINT_DEFINITIONS" & vbNewLine
        sSql &= "WHERE UID NOT IN (SELECT CP_UID FROM @schema.OD_INTERFACECP_ASSIGN WHERE INTERFACE_UID='" & InterfaceID.ToString & "')"

        Return ds.RunQuery(PrepareSql(sSql))
    End Function
    Public Shared Sub AssignCPToInterface(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String, TypeID As Guid, CP_ID As Guid)
        ' Finds the definition row for the name, description and type. The new assignment starts
        ' with Anzahl 1 and Last 1.
        Dim IntID As Guid = GetIntID(ds, InterfaceName, InterfaceBeschr, TypeID)
        Dim sSql As String = "INSERT INTO @schema.OD_INTERFACECP_ASSIGN (INTERFACE_UID, CP_UID, Anzahl, Last) VALUES(@iid, @cpid, 1, 1)"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@iid", IntID))
        params.Add(ds.GetNewParameter("@cpid", CP_ID))
        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub
    Public Shared Sub UnassignCPToInterface(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String, TypeID As Guid, CP_ID As Guid)
        ' Uses the same definition lookup as AssignCPToInterface and deletes the assignment row
        ' for that CP definition.
        Dim IntID As Guid = GetIntID(ds, InterfaceName, InterfaceBeschr, TypeID)
        Dim sSql As String = "DELETE FROM @schema.OD_INTERFACECP_ASSIGN WHERE INTERFACE_UID=@iid AND CP_UID=@cpid"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@iid", IntID))
        params.Add(ds.GetNewParameter("@cpid", CP_ID))
        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub

    Public Shared Function SelectCPAssign(ds As ISHDataSource, Assign As DataRowView) As DataRow
        ' Key values come from the view's INTERFACE_UID and CP_UID columns as text. Nothing is
        ' returned when no assignment row matches.
        Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.OD_INTERFACECP_ASSIGN WHERE INTERFACE_UID='" & Assign("INTERFACE_UID").ToString & "' AND CP_UID='" & Assign("CP_UID").ToString & "'"))
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function
    Public Shared Sub UpdateCPAssign(ds As ISHDataSource, Assign As DataRowView)
        Try
            ' Writes the edited Anzahl and Last back to the assignment row. SelectCPLast and
            ' CreateCPInstances-based flows read these values later.
            ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema.OD_INTERFACECP_ASSIGN SET Anzahl=@anz, Last=@last WHERE INTERFACE_UID='" & Assign("INTERFACE_UID").ToString & "' AND CP_UID='" & Assign("CP_UID").ToString & "'"), {ds.GetNewParameter("@anz", Assign("Anzahl")), ds.GetNewParameter("@last", Assign("Last"))})
        Catch ex As Exception
            ' The catch rethrows the same exception unchanged, so callers see the error as if
            ' there were no Try.
            Throw
        End Try
    End Sub
    Public Shared Sub UpdateTypeAssign(ds As ISHDataSource, Assign As DataRowView)
        ' Writes only the Passthrough flag of one definition row, found by its UID.
        ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema.OD_INTERFACE_DEFINITIONS SET Passthrough=@pass WHERE UID=@id"), {ds.GetNewParameter("@pass", Assign("Passthrough")), ds.GetNewParameter("@id", Assign("UID"))})
    End Sub
    Public Shared Sub UpdateInterface(ds As ISHDataSource, oldName As Object, oldBeschr As Object, newInterface As DataRowView)
        Dim sSql As String = ""
        ' When both old values are DBNull, the interface is treated as new and inserted once with
        ' Type_UID Guid.Empty, because no type is assigned yet.
        If IsDBNull(oldName) AndAlso IsDBNull(oldBeschr) Then
            sSql = "INSERT INTO @schema.OD_INTERFACE_DEFINITIONS (UID, Name, Beschreibung, Type_UID, Passthrough) VALUES (@uid, @nam, @bes, @typ, 'False')"
        Else
            ' Otherwise every definition row with the old name is renamed, across all types. The
            ' old description narrows the match only when it is not DBNull. Example: old ("Eth",
            ' DBNull) renames every "Eth" row whatever its description.
            sSql = "UPDATE @schema.OD_INTERFACE_DEFINITIONS SET Name=@nam, Beschreibung=@bes WHERE Name=@oldnam" & If(IsDBNull(oldBeschr), "", " AND Beschreibung=@oldbes")
        End If

        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@nam", newInterface("Name")))
        params.Add(ds.GetNewParameter("@bes", newInterface("Beschreibung")))
        params.Add(ds.GetNewParameter("@oldnam", oldName))
        params.Add(ds.GetNewParameter("@oldbes", oldBeschr))
        params.Add(ds.GetNewParameter("@uid", Guid.NewGuid))
        params.Add(ds.GetNewParameter("@typ", Guid.Empty))

        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub
    Public Shared Function GetIntID(ds As ISHDataSource, IntName As String, IntBeschr As String, TypeID As Guid) As Guid
        ' Finds the definition UID for one name, description and type. A Nothing result becomes
        ' Guid.Empty, since Nothing converts to the default Guid.
        Dim val As Object = ds.GetValue(PrepareSql("SELECT UID FROM @schema.OD_INTERFACE_DEFINITIONS WHERE Name=@name AND  Beschreibung=@beschr AND Type_UID='" & TypeID.ToString & "'"), {ds.GetNewParameter("@name", If(IntName, String.Empty)), ds.GetNewParameter("@beschr", If(IntBeschr, String.Empty))})
        If val Is Nothing Then Return Nothing
        Return CType(val, Guid)
    End Function

    Public Shared Function SelectConnectionPoints(ds As ISHDataSource) As DataTable
        ' Each CP definition is joined with the EDIT_UID of its type, which UpdateConnectionPoint
        ' reads and writes.
        Dim sSql As String = "SELECT def.*,types.EDIT_UID FROM @schema.OD_CONNECTIONPOINT_DEFINITIONS as def" & vbNewLine
        sSql &= "LEFT JOIN @schema.TYPES as types on types.TYPE_UID=def.TYPEID"
        Return ds.RunQuery(PrepareSql(sSql))
    End Function
    Public Shared Sub UpdateConnectionPoint(ds As ISHDataSource, CP As DataRowView, appSpace As ApplicationSpace)
        Dim sSql As String = ""
        Dim params As New List(Of DbParameter)
        ' A DBNull UID marks a new definition. DataTypes.SaveObjectType first creates its object
        ' type, and the new TypeId is stored in TYPEID.
        If IsDBNull(CP("UID")) Then
            Dim Type = DataTypes.SaveObjectType(ds, appSpace, Nothing, CStr(CP("Name")), "", "OD_CONNECTIONPOINT_INSTANCES", "", "", 0, If(IsDBNull(CP("EDIT_UID")), Guid.Empty, CP("EDIT_UID")), False, Guid.Empty)

            sSql = "INSERT INTO @schema.OD_CONNECTIONPOINT_DEFINITIONS (UID, Name, Beschreibung, Input, Output, DefaultInstanceName, TYPEID) VALUES (@uid, @name, @beschr, @in, @out, @defname, @tid)"
            params.Add(ds.GetNewParameter("@tid", Type.TypeId))
            params.Add(ds.GetNewParameter("@uid", Guid.NewGuid))
        Else
            ' For an existing definition, the definition row and its type row in TYPES are updated
            ' in one batch, so the type name follows the CP name.
            sSql = "UPDATE @schema.OD_CONNECTIONPOINT_DEFINITIONS SET Name=@name, Beschreibung=@beschr, Input=@in, Output=@out, DefaultInstanceName=@defname WHERE UID=@uid" & vbNewLine & vbNewLine
            sSql &= "UPDATE @schema.TYPES SET NAME=@name, EDIT_UID=@edid WHERE TYPE_UID=@tid"
            params.Add(ds.GetNewParameter("@tid", CP("TYPEID")))
            params.Add(ds.GetNewParameter("@uid", CP("UID")))
        End If

        params.Add(ds.GetNewParameter("@name", CP("Name")))
        params.Add(ds.GetNewParameter("@beschr", CP("Beschreibung")))
        params.Add(ds.GetNewParameter("@in", CP("Input")))
        params.Add(ds.GetNewParameter("@out", CP("Output")))
        params.Add(ds.GetNewParameter("@defname", CP("DefaultInstanceName")))
        ' @edid is added in both cases. Only the update text uses it. The insert's type gets its
        ' edit id through SaveObjectType.
        params.Add(ds.GetNewParameter("@edid", CP("EDIT_UID")))

        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub
    Public Shared Sub DeleteConnectionPoint(ds As ISHDataSource, CPDefID As Guid)
        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.OD_CONNECTIONPOINT_DEFINITIONS WHERE UID='" & CPDefID.ToString & "'"))
    End Sub

    Public Shared Function SelectMedienForCP(ds As ISHDataSource, CP_ID As Guid) As DataTable
        ' Medium definitions allowed for one CP definition, through the definition-level
        ' assignment table.
        Return ds.RunQuery(PrepareSql("SELECT UID, Name, Beschreibung FROM @schema.OD_MEDIUM_DEFINITIONS WHERE UID IN (SELECT MEDIUM_UID FROM @schema.OD_CPMEDIUM_DEFINITIONS_ASSIGN WHERE CP_UID='" & CP_ID.ToString & "')"))
    End Function
    Public Shared Function SelectMedienForCP(ds As ISHDataSource, ParamArray CP_ID() As Guid) As DataTable
        Dim sCPs As String = ""

        ' Builds a quoted list, for example 'a','b', and TrimEnd removes the trailing comma. The
        ' result holds the media allowed for any of the given CP definitions.
        For Each ID As Guid In CP_ID
            sCPs &= "'" & ID.ToString & "',"
        Next
        sCPs = sCPs.TrimEnd(","c)

        Return ds.RunQuery(PrepareSql("SELECT UID, Name, Beschreibung FROM @schema.OD_MEDIUM_DEFINITIONS WHERE UID IN (SELECT MEDIUM_UID FROM @schema.OD_CPMEDIUM_DEFINITIONS_ASSIGN WHERE CP_UID in (" & sCPs & "))"))
    End Function
    Public Shared Function SelectInterfacesForCP(ds As ISHDataSource, CP_ID As Guid) As DataTable
        ' Distinct interface name/description pairs whose definitions have this CP definition
        ' assigned.
        Return ds.RunQuery(PrepareSql("SELECT DISTINCT Name, Beschreibung FROM @schema.OD_INTERFACE_DEFINITIONS WHERE UID IN (SELECT INTERFACE_UID FROM @schema.OD_INTERFACECP_ASSIGN WHERE CP_UID='" & CP_ID.ToString & "')"))
    End Function

    Public Shared Function SelectUnassignedMediumForCP(ds As ISHDataSource, CP_ID As Guid) As DataTable
        ' Medium definitions that are not yet allowed for this CP definition, offered for
        ' AssignMediumToCP.
        Return ds.RunQuery(PrepareSql("SELECT UID, Name, Beschreibung FROM @schema.OD_MEDIUM_DEFINITIONS WHERE UID NOT IN (SELECT MEDIUM_UID FROM @schema.OD_CPMEDIUM_DEFINITIONS_ASSIGN WHERE CP_UID='" & CP_ID.ToString & "')"))
    End Function
    Public Shared Sub AssignMediumToCP(ds As ISHDataSource, Medium_ID As Guid, CP_ID As Guid)
        ' The argument order is medium then CP, but the columns are written CP first.
        ds.ExcecuteNonQuery(PrepareSql("INSERT INTO @schema.OD_CPMEDIUM_DEFINITIONS_ASSIGN (CP_UID, MEDIUM_UID) VALUES ('" & CP_ID.ToString & "', '" & Medium_ID.ToString & "')"))
    End Sub
    Public Shared Sub UnassignMediumToCP(ds As ISHDataSource, MediumDefID As Guid, CPDefID As Guid)
        ' Removes one medium permission from a CP definition. Medium instances already built on it
        ' are not touched here.
        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.OD_CPMEDIUM_DEFINITIONS_ASSIGN WHERE CP_UID='" & CPDefID.ToString & "' AND MEDIUM_UID='" & MediumDefID.ToString & "'"))
    End Sub

    Public Shared Function SelectMedien(ds As ISHDataSource) As DataTable
        Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.OD_MEDIUM_DEFINITIONS"))
    End Function
    Public Shared Sub UpdateMedium(ds As ISHDataSource, Medium As DataRowView)
        ' Works like UpdateConnectionPoint: a DBNull UID inserts with a new Guid, and any other
        ' value updates that row's name, description and edit id.
        Dim sSql As String = ""

        Dim params As New List(Of DbParameter)
        If IsDBNull(Medium("UID")) Then
            sSql = "INSERT INTO @schema.OD_MEDIUM_DEFINITIONS (UID, Name, Beschreibung, Edit_UID) VALUES (@uid, @name, @bes, @eid)"
            params.Add(ds.GetNewParameter("@uid", Guid.NewGuid))
        Else
            sSql = "UPDATE @schema.OD_MEDIUM_DEFINITIONS SET Name=@name, Beschreibung=@bes, Edit_UID=@eid WHERE UID=@uid"
            params.Add(ds.GetNewParameter("@uid", Medium("UID")))
        End If

        params.Add(ds.GetNewParameter("@name", Medium("Name")))
        params.Add(ds.GetNewParameter("@bes", Medium("Beschreibung")))
        params.Add(ds.GetNewParameter("@eid", Medium("Edit_UID")))

        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub
    Public Shared Sub DeleteMedium(ds As ISHDataSource, MediumDefID As Guid)
        ' Deletes the medium definition row by UID.
        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.OD_MEDIUM_DEFINITIONS WHERE UID='" & MediumDefID.ToString & "'"))
    End Sub

    Public Shared Function SelectCPForMedium(ds As ISHDataSource, Medium_ID As Guid) As DataTable
        ' CP definitions allowed on a medium definition, the reverse of SelectMedienForCP.
        Return ds.RunQuery(PrepareSql("SELECT UID, Name, Beschreibung, Input, Output, DefaultInstanceName as Prefix FROM @schema.OD_CONNECTIONPOINT_DEFINITIONS WHERE UID IN (SELECT CP_UID FROM @schema.OD_CPMEDIUM_DEFINITIONS_ASSIGN WHERE MEDIUM_UID='" & Medium_ID.ToString & "')"))
    End Function
    Public Shared Function SelectUnassignedCPForMedium(ds As ISHDataSource, Medium_ID As Guid) As DataTable
        ' CP definitions not yet allowed on the medium definition.
        Return ds.RunQuery(PrepareSql("SELECT UID, Name, Beschreibung, Input, Output, DefaultInstanceName as Prefix FROM @schema.OD_CONNECTIONPOINT_DEFINITIONS WHERE UID NOT IN (SELECT CP_UID FROM @schema.OD_CPMEDIUM_DEFINITIONS_ASSIGN WHERE MEDIUM_UID='" & Medium_ID.ToString & "')"))
    End Function

    ''' <summary>
    ''' Prüfen ob für einen Type Instanzen existieren
    ''' </summary>
    Public Shared Function HasTypeInstances(ds As ISHDataSource, TypeID As Guid) As Boolean
        ' Counts interface instances on every PIDX element of the given type. Any count above zero
        ' means the type is in use.
        Dim sSql As String = "SELECT Count(*) FROM @schema.OD_INTERFACE_INSTANCES WHERE ElementHID in (SELECT HID FROM @schema.PIDX where TYPE_UID='" & TypeID.ToString & "')"
        Return CInt(ds.GetValue(PrepareSql(sSql))) > 0
    End Function
    ''' <summary>
    ''' Prüfen ob zu einem Interface Typ:CP zuordnungen vorhanden sind
    ''' </summary>
    Public Shared Function HasInterfaceCPAssigned(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String, TypeID As Guid) As Boolean
        ' The definition is looked up first. If none is found, Guid.Empty is used as the key and
        ' the count is expected to be zero.
        Dim IntID As Guid = GetIntID(ds, InterfaceName, InterfaceBeschr, TypeID)
        Dim sSql As String = "SELECT Count(*) FROM @schema.OD_INTERFACECP_ASSIGN WHERE INTERFACE_UID='" & IntID.ToString & "'"
        Return CInt(ds.GetValue(PrepareSql(sSql))) > 0
    End Function
    ''' <summary>
    ''' Prüfen ob zu einem Interface mehr als ein Typ zugewiesen sind
    ''' </summary>
    Public Shared Function HasInterfaceTypesAssigned(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String) As Boolean
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@nam", InterfaceName))
        params.Add(ds.GetNewParameter("@bes", InterfaceBeschr))
        ' "> 1" means the interface is defined for more than one type. A single definition row
        ' returns False.
        Return CInt(ds.GetValue(PrepareSql("SELECT Count(*) FROM @schema.OD_INTERFACE_DEFINITIONS WHERE Name=@nam AND Beschreibung=@bes"), params.ToArray)) > 1
    End Function
    ''' <summary>
    ''' Prüfen ob für ein Medium Instanzen existieren
    ''' </summary>
    Public Shared Function HasMediumInstances(ds As ISHDataSource, MediumDefID As Guid) As Boolean
        ' True when any medium instance uses this definition.
        Return CInt(ds.GetValue(PrepareSql("SELECT Count(*) FROM @schema.OD_MEDIUM_INSTANCES WHERE DefUID='" & MediumDefID.ToString & "'"))) > 0
    End Function
    ''' <summary>
    ''' Prüfen ob für ein CP Instanzen existieren
    ''' </summary>
    Public Shared Function HasCPInstances(ds As ISHDataSource, CPDefID As Guid) As Boolean
        ' True when any CP instance was created from this definition.
        Return CInt(ds.GetValue(PrepareSql("SELECT Count(*) FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE DefID='" & CPDefID.ToString & "'"))) > 0
    End Function
    ''' <summary>
    ''' Prüfen ob zwischen einem cp und einem medium bereits verbindungen bestehen
    ''' </summary>
    Public Shared Function ExistsConnection(ds As ISHDataSource, MediumDefID As Guid, CPDefID As Guid) As Boolean
        ' Works at definition level: counts assignment rows that join a CP made from the CP
        ' definition with a medium made from the medium definition.
        Dim sSql As String = "SELECT Count(*) FROM @schema.OD_CPMEDIUM_INSTANCES_ASSIGN" & vbNewLine
        sSql &= "WHERE CP_UID IN (SELECT CP_UID FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE DefID='" & CPDefID.ToString & "')" & vbNewLine
        sSql &= "AND MEDIUM_UID IN (SELECT UID FROM @schema.OD_MEDIUM_INSTANCES WHERE DefUID='" & MediumDefID.ToString & "')"
        Return CInt(ds.GetValue(PrepareSql(sSql))) > 0
    End Function


    Public Shared Sub DeleteInterface(ds As ISHDataSource, InterfaceName As String, InterfaceBeschr As String)
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@nam", InterfaceName))
        params.Add(ds.GetNewParameter("@bes", InterfaceBeschr))

        ' Deletes the definition rows of every type that share the name and description.
        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.OD_INTERFACE_DEFINITIONS WHERE Name=@nam AND Beschreibung=@bes"), params.ToArray)
    End Sub

    ''' <summary>
    ''' Liest Elemente aus mit der max anzahl cps
    ''' </summary>
    Public Shared Function SelectMaxConnectedCPs(ds As ISHDataSource, appSpace As ApplicationSpace, CPDefID As Guid, ElementTypeID As Guid, Anzahl As Integer) As List(Of PIDXEntry)
        ' Collects the HIDs of all elements of the given type, to keep only CPs whose PIDX parent
        ' is one of them.
        Dim elements As DataTable = DataElements.SelectAllFullElements(ds, appSpace, ElementTypeID)
        Dim elementHIDs As New List(Of String)
        For Each dr As DataRow In elements.Rows
            elementHIDs.Add(dr("HID"))
        Next

        ' The default instance name is read here, but the filter below uses only the port number.
        Dim sDefName As String = CStr(ds.GetValue(PrepareSql("SELECT DefaultInstanceName FROM @schema.OD_CONNECTIONPOINT_DEFINITIONS WHERE UID='" & CPDefID.ToString & "'")))
        Dim sSql As String = "SELECT * FROM @schema.OD_CONNECTIONPOINT_INSTANCES WHERE DefID='" & CPDefID.ToString & "'"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sSql))
        Dim instances As New List(Of PIDXEntry)
        For Each drCP As DataRow In dt.Rows
            Dim cp As PIDXEntry = DataElements.SelectElement(ds, drCP("CP_UID").ToString, "")
            If cp IsNot Nothing Then
                If elementHIDs.Contains(HID.GetHIDParent(cp.HID.ToString)) Then
                    ' Keeps the CPs whose port number is above Anzahl and that are connected.
                    ' Example: Anzahl 4 returns connected CPs at ports 5 and up. A DBNull port
                    ' skips the CP.
                    If Not IsDBNull(drCP("Portnummer")) AndAlso CInt(drCP("Portnummer")) > Anzahl Then
                        If IsConnected(ds, New ElementNode(drCP("CP_UID").ToString, cp.Name, ElementType.Connectionpoint, Nothing, cp.TypeId, appSpace, ds)) Then instances.Add(cp)
                    End If
                End If
            End If
        Next

        Return instances
    End Function

    Public Shared Function InsertView(ds As ISHDataSource, Name As String) As Guid
        ' Creates a dependency view with a new UID and returns it for the tree calls below.
        Dim viewID As Guid = Guid.NewGuid
        Dim sSql As String = "INSERT INTO @schema.OD_DEPENDENCY_VIEWS (UID,Name) VALUES (@uid,@name)"
        ds.ExcecuteNonQuery(PrepareSql(sSql), {ds.GetNewParameter("@name", Name), ds.GetNewParameter("@uid", viewID)})
        Return viewID
    End Function
    Public Shared Function SelectViews(ds As ISHDataSource) As DataTable
        Dim sSql = "SELECT * FROM @schema.OD_DEPENDENCY_VIEWS"
        Return ds.RunQuery(PrepareSql(sSql))
    End Function
    Public Shared Sub UpdateView(ds As ISHDataSource, View As DataRow)
        ' Only the name of a dependency view can change. UID picks the row.
        Dim sSql As String = "UPDATE @schema.OD_DEPENDENCY_VIEWS SET Name=@name WHERE UID=@uid"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@name", View("Name")))
        params.Add(ds.GetNewParameter("@uid", View("UID")))
        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub

    Public Shared Sub AddConnection(ds As ISHDataSource, ViewID As Guid, Parent As DependencyTreeNode, Child As DependencyTreeNode)
        ' Each tree edge is stored as a child row. A Nothing parent stores DBNull in ParentID,
        ' which marks a root node.
        Dim sSql As String = "INSERT INTO @schema.OD_DEPENDENCY_TREE (VIEW_ID,ElementID,ParentID,NodeType,ElementName) VALUES(@vid,@id,@parent,@type,@name)"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@vid", ViewID))
        params.Add(ds.GetNewParameter("@id", Child.ID))
        If Parent Is Nothing Then
            params.Add(ds.GetNewParameter("@parent", DBNull.Value))
        Else
            params.Add(ds.GetNewParameter("@parent", Parent.ID))
        End If
        params.Add(ds.GetNewParameter("@type", Child.NodeType))
        params.Add(ds.GetNewParameter("@name", Child.Name))
        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub
    Public Shared Sub DeleteConnection(ds As ISHDataSource, ViewID As Guid, Parent As DependencyTreeNode, Child As DependencyTreeNode)
        ' In SQL, "ParentID=@parent" is never true when both are NULL, so the extra clause is
        ' needed for root rows to match when Parent is Nothing.
        Dim sSql As String = "DELETE FROM @schema.OD_DEPENDENCY_TREE WHERE VIEW_ID=@vid and ElementID=@id and (ParentID=@parent or (ParentID is null and @parent is null)) and NodeType=@type"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@vid", ViewID))
        params.Add(ds.GetNewParameter("@id", Child.ID))
        If Parent Is Nothing Then
            params.Add(ds.GetNewParameter("@parent", DBNull.Value))
        Else
            params.Add(ds.GetNewParameter("@parent", Parent.ID))
        End If
        params.Add(ds.GetNewParameter("@type", Child.NodeType))
        ds.ExcecuteNonQuery(PrepareSql(sSql), params.ToArray)
    End Sub
    Public Shared Function SelectElements(ds As ISHDataSource, ViewID As Guid, Parent As DependencyTreeNode) As DataTable
        ' The SQL text is finished after the parent check: "IS NULL" for roots, because "=NULL"
        ' matches nothing, otherwise a parameter. Children come back sorted by ElementName.
        Dim sSql As String = "SELECT * FROM @schema.OD_DEPENDENCY_TREE WHERE VIEW_ID=@view AND ParentID"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@view", ViewID))
        If Parent Is Nothing Then
            sSql &= " IS NULL"
        Else
            sSql &= "=@parent"
            params.Add(ds.GetNewParameter("@parent", Parent.ID))
        End If
        sSql &= vbNewLine & "ORDER BY ElementName"

        Return ds.RunQuery(PrepareSql(sSql), params.ToArray)
    End Function

    ''' <summary>
    ''' Lädt alle Zugeniesenen elemente vom element
    ''' </summary>
    Public Shared Function SelectStandardConnectedElements(ds As ISHDataSource, HID As String) As DataTable
        ' Uses the same join chain as SelectConnectedElements, limited to the element's standard
        ' interface instance. Each row adds the full name from GetFullElementName and the ids of
        ' both CPs and the medium.
        Dim sSql As String = "select pidx2.*, @schema.GetFullElementName(pidx2.HID,' - ',0) as PIDX_FULLNAME, cpins1.CP_UID as SourceCP, cpins2.CP_UID as SinkCP, med1.MEDIUM_UID as MediumID from @schema.OD_INTERFACE_INSTANCES as intins1" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins1 on cpins1.INT_INS_UID=intins1.UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_DEFINITIONS as cpdef1 on cpdef1.UID=cpins1.DefID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx1 on pidx1.UID=cpins1.uid and pidx1.HID=cpins1.hid" & vbNewLine
        sSql &= "right join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med1 on med1.CP_UID=cpins1.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CPMEDIUM_INSTANCES_ASSIGN as med2 on med2.MEDIUM_UID=med1.MEDIUM_UID and med2.CP_UID<>cpins1.CP_UID" & vbNewLine
        sSql &= "left join @schema.OD_CONNECTIONPOINT_INSTANCES as cpins2 on cpins2.CP_UID=med2.CP_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx3 on pidx3.HID=cpins2.HID and pidx3.UID=cpins2.UID" & vbNewLine
        sSql &= "left join @schema.OD_INTERFACE_INSTANCES as intins2 on intins2.UID=cpins2.INT_INS_UID" & vbNewLine
        sSql &= "left join @schema.PIDX as pidx2 on pidx2.HID=intins2.ElementHID" & vbNewLine
        ' Only connected elements whose PIDX STATE is 10 are returned.
        sSql &= "where pidx2.STATE = 10 AND intins1.ElementHID=@hid AND intins1.DefUID = '" & FixedGUIDs.Standard_Zuweisung_Interface_DefID.ToString & "'"

        Return ds.RunQuery(PrepareSql(sSql), {ds.GetNewParameter("@hid", If(HID, String.Empty))})
    End Function
    ''' <summary>
    ''' Lädt den CP für die Standard Zuweisung an einem Element
    ''' </summary>
    Public Shared Function SelectStandardCPIDByHID(ds As ISHDataSource, HID As String) As Guid
        ' Returns the same value as GetCPID(ds, hid): the CP_UID at port 1 of the standard
        ' interface instance, or Guid.Empty.
        Dim intIns As DataRow = SelectInterfaceInstance(ds, HID, FixedGUIDs.Standard_Zuweisung_Interface_DefID)
        If intIns IsNot Nothing Then
            Dim cpIns As DataRow = SelectCPInstance(ds, intIns("UID"), 1)
            If cpIns IsNot Nothing Then Return cpIns("CP_UID")
        End If

        Return Guid.Empty
    End Function

End Class
End Namespace
