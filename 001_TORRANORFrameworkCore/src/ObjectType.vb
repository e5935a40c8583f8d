' Models one object type read from a type-definition row, together with its field definitions.
' FromRow converts the row's columns, mapping database nulls to defaults, and the constructor
' stores the scalars. ResolveTypeInformation then loads the type's field rows, sorts them into
' properties and aggregations, picks the tree image and builds a join clause. AddDefaultFields
' then adds each default field whose name the type does not already define. UpdateFromRow repeats
' that rebuild on an existing instance, and GetNewHid produces a new hierarchical ID by the rule
' stored in NewHid.
Imports System.Data.Common
Imports ISH

Public Class ObjectType
    Public Shared ReadOnly AllTypesGUID As New Guid("05D7BD50-C4F8-4789-B06A-11E75D5700F3")
    Private m_TypeUid As Guid
    Private m_GroupId As Nullable(Of Guid)
    Private m_Name As String
    Private m_Description As String
    Private m_TableName As String
    Private m_NewHid As String
    Private m_NewHidPattern As String
    Private m_NameExpression As String
    Private m_MaxAssign As String
    Private m_EditId As Nullable(Of Guid)
    Private m_SpezEditId As Nullable(Of Guid)
    Private m_NewEditId As Nullable(Of Guid)
    Private m_FullSelectJoinSql As String
    Private m_ImageBinary As Byte()
    Private m_Image As TORRANORImageAssign
    Private m_DefaultFieldsAreProperties As Boolean
    Private m_AllowSubElements As Boolean
    Private m_PositioningSymbolReference As String


    ''' <summary>
    ''' Keyed by field ID; holds the type's own fields plus the default fields.
    ''' </summary>
    Private m_FieldsById As Dictionary(Of String, ObjectTypeFieldDefinition)
    ''' <summary>
    ''' Keyed by name; when two fields share a name, the first one added keeps the entry.
    ''' </summary>
    Private m_FieldsByName As Dictionary(Of String, ObjectTypeFieldDefinition)
    ''' <summary>
    ''' Both stay Nothing until the type has at least one field row. They hold only the type's own
    ''' fields and never the default ones, because the split into them runs before AddDefaultFields.
    ''' Aggregations are ordered by field ID.
    ''' </summary>
    Private m_Properties As Dictionary(Of String, ObjectTypeFieldDefinition)
    Private m_Aggregations As SortedDictionary(Of String, ObjectTypeFieldDefinition)

    Public Sub New(ByVal ds As XMLStructure.ISHDataSource, ByVal infrastructureContainer As InfrastructureContainer, _
                   ByVal TypeUid As Guid, ByVal Name As String, ByVal Description As String, ByVal TableName As String, _
                   ByVal NewHid As String, ByVal NameExression As String, ByVal MaxAssign As String, ByVal EditId As Nullable(Of Guid), ByVal DefaultFieldsAreProperties As Boolean, ByVal AllowSubElements As Boolean, _
                   ByVal NewEditId As Nullable(Of Guid), ByVal spezEditUid As Nullable(Of Guid))
        m_TypeUid = TypeUid
        m_Name = Name
        m_Description = Description
        m_TableName = TableName
        m_NewHid = NewHid
        m_NameExpression = NameExression
        m_MaxAssign = MaxAssign
        m_EditId = EditId
        m_NewEditId = NewEditId
        m_DefaultFieldsAreProperties = DefaultFieldsAreProperties
        m_AllowSubElements = AllowSubElements
        m_SpezEditId = spezEditUid

        ' Both maps must exist before ResolveTypeInformation fills them. ResolveTypeInformation
        ' runs before AddDefaultFields so that a type field wins over a default field of the same
        ' name.
        m_FieldsById = New Dictionary(Of String, ObjectTypeFieldDefinition)
        m_FieldsByName = New Dictionary(Of String, ObjectTypeFieldDefinition)
        ResolveTypeInformation(ds, infrastructureContainer)
        AddDefaultFields()
    End Sub

    Private Sub AddDefaultFields()
        For Each dField As ObjectTypeFieldDefinition In ObjectTypeFieldDefinition.DefaultFieldsByName.Values
            ' Only the name is checked; a default field whose Id is already a key in m_FieldsById
            ' makes Add throw, and nothing here catches it.
            If Not m_FieldsByName.ContainsKey(dField.Name) Then
                m_FieldsById.Add(dField.Id, dField)
                m_FieldsByName.Add(dField.Name, dField)
            End If
        Next
    End Sub

    Private Sub ResolveTypeInformation(ByVal ds As XMLStructure.ISHDataSource, ByVal infrastructureContainer As InfrastructureContainer)
        Try

            Dim drlFieldDefs() As DataRow = DataTypes.SelectObjectTypeFields(ds, m_TypeUid, TableName)
            If Not drlFieldDefs Is Nothing AndAlso drlFieldDefs.Length > 0 Then
                m_Properties = New Dictionary(Of String, ObjectTypeFieldDefinition)
                m_Aggregations = New SortedDictionary(Of String, ObjectTypeFieldDefinition)
                For Each drFieldDef As DataRow In drlFieldDefs
                    Dim uId As String = drFieldDef.Item("ID").ToString()
                    Dim fieldName As String = drFieldDef.Item("NAME").ToString()
                    ' A repeated ID throws here. The Catch below logs it, and the image and join
                    ' clause steps are then skipped, leaving the type partly filled.
                    m_FieldsById.Add(uId, ObjectTypeFieldDefinition.FromRow(drFieldDef, TypeId))
                    ' For a repeated name the first row keeps the entry, so later rows are
                    ' reachable only by ID.
                    If Not m_FieldsByName.ContainsKey(fieldName) Then m_FieldsByName.Add(fieldName, m_FieldsById(uId))
                Next
                For Each fieldDef As ObjectTypeFieldDefinition In m_FieldsById.Values
                    If fieldDef.IsProperty Then
                        m_Properties.Add(fieldDef.Id, fieldDef)
                    End If
                    If fieldDef.IsAggreation Then
                        m_Aggregations.Add(fieldDef.Id, fieldDef)
                    End If
                Next

            End If

            ' Takes the first assignment listed for this type id under OTYP_TREE, and an empty
            ' list makes the index throw into the Catch. When no entry exists, Image is not
            ' touched, so after UpdateFromRow the earlier image remains.
            If infrastructureContainer.ImageAssigns.ContainsKey("OTYP_TREE") Then
                If infrastructureContainer.ImageAssigns("OTYP_TREE").ContainsKey(Me.TypeId.ToString) Then
                    Dim oImgAssigns As List(Of TORRANORImageAssign) = infrastructureContainer.ImageAssigns("OTYP_TREE")(Me.TypeId.ToString)
                    Me.Image = oImgAssigns(0)
                End If
            End If

            ' Example: TableName "ORDERS" gives " INNER JOIN @schema.ORDERS AS OT ON PIDX.[UID] =
            ' OT.[UID] ", with @schema left in the text as is. An empty table name keeps the
            ' previous value, which is Nothing for a new instance.
            If m_TableName <> String.Empty Then
                m_FullSelectJoinSql = " INNER JOIN @schema." & m_TableName & " AS OT ON PIDX.[UID] = OT.[UID] "
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(ObjectType), "Typinformationen konnte nicht ermittelt werden!" & vbNewLine & _
                                                 ex.Message, ex)
        End Try

    End Sub


    Friend Shared Function FromRow(ByVal ds As XMLStructure.ISHDataSource, ByVal infrastructureContainer As InfrastructureContainer, ByVal dr As DataRow) As ObjectType
        ' A null EDIT_UID or NEWEDIT_UID becomes Guid.Empty, so EditId and NewEditId have a value
        ' here, while a null SPEZ_EDIT_UID stays Nothing. UpdateFromRow maps nulls in the first
        ' two columns to Nothing instead.
        Dim editUid As Nullable(Of Guid) = If(IsDBNull(dr("EDIT_UID")), Guid.Empty, dr("EDIT_UID"))
        Dim newEditUid As Nullable(Of Guid) = If(IsDBNull(dr("NEWEDIT_UID")), Guid.Empty, dr("NEWEDIT_UID"))
        Dim DefaultFieldsAreProperties As Boolean = If(IsDBNull(dr("DEFAULTFIELDS_ARE_PROPERTIES")), False, dr("DEFAULTFIELDS_ARE_PROPERTIES"))
        Dim AllowSubElements As Boolean = If(IsDBNull(dr("ALLOWSUBELEMENTS")), False, dr("ALLOWSUBELEMENTS"))
        Dim spezEditUid As Nullable(Of Guid) = If(IsDBNull(dr("SPEZ_EDIT_UID")), Nothing, dr("SPEZ_EDIT_UID"))


        ' NAME and TYPE_UID are converted without a null check, so a null in either column makes
        ' the conversion throw.
        Dim m As New ObjectType(ds, infrastructureContainer, CType(dr("TYPE_UID"), Guid), dr("NAME"), dr("DESCRIPTION").ToString, _
            dr("TABLENAME").ToString, dr("NEWHID").ToString, dr("NAME_EXPR").ToString, dr("MAX_ASSIGN").ToString, editUid, DefaultFieldsAreProperties, AllowSubElements, _
            newEditUid, spezEditUid)
        If Not IsDBNull(dr("GROUP_UID")) Then
            m.GroupId = dr("GROUP_UID")
        End If
        ' NEWHID_PATTERN and POS_SYMBOL_REF are optional columns; when the table lacks them, the
        ' properties stay Nothing.
        If dr.Table.Columns.Contains("NEWHID_PATTERN") Then
            m.NewHidPattern = dr("NEWHID_PATTERN").ToString
        End If
        If dr.Table.Columns.Contains("POS_SYMBOL_REF") Then
            m.PositioningSymbolReference = dr("POS_SYMBOL_REF").ToString
        End If

        Return m
    End Function

    ''' <summary>
    ''' Refreshes the instance in place, so holders of this reference see the new definition.
    ''' TypeId, GroupId, SpezEditId, DefaultFieldsAreProperties, NewHidPattern and
    ''' PositioningSymbolReference are not reread and keep their values.
    ''' </summary>
    Friend Sub UpdateFromRow(ByVal ds As XMLStructure.ISHDataSource, ByVal infrastructureContainer As InfrastructureContainer, ByVal dr As DataRow)
        m_Name = dr("NAME")
        m_Description = dr("DESCRIPTION").ToString
        m_TableName = dr("TABLENAME").ToString
        m_NewHid = dr("NEWHID").ToString
        m_NameExpression = dr("NAME_EXPR").ToString
        m_MaxAssign = dr("MAX_ASSIGN").ToString
        m_EditId = If(IsDBNull(dr("EDIT_UID")), Nothing, dr("EDIT_UID"))
        m_NewEditId = If(IsDBNull(dr("NEWEDIT_UID")), Nothing, dr("NEWEDIT_UID"))
        m_AllowSubElements = If(IsDBNull(dr("ALLOWSUBELEMENTS")), False, dr("ALLOWSUBELEMENTS"))

        ' Collections are cleared rather than replaced. If the new definition has no field rows,
        ' Properties and Aggregations stay as empty dictionaries, not Nothing.
        If Not m_FieldsById Is Nothing Then m_FieldsById.Clear()
        If Not m_FieldsByName Is Nothing Then m_FieldsByName.Clear()
        If Not m_Properties Is Nothing Then m_Properties.Clear()
        If Not m_Aggregations Is Nothing Then m_Aggregations.Clear()

        ResolveTypeInformation(ds, infrastructureContainer)
        AddDefaultFields()
    End Sub

    Public ReadOnly Property TypeId() As Guid
        Get
            Return m_TypeUid
        End Get
    End Property

    Public Property GroupId() As Nullable(Of Guid)
        Get
            Return m_GroupId
        End Get
        Set(ByVal value As Nullable(Of Guid))
            m_GroupId = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            m_Description = value
        End Set
    End Property

    Public Property TableName() As String
        Get
            Return m_TableName
        End Get
        Set(ByVal value As String)
            m_TableName = value
        End Set
    End Property

    Public ReadOnly Property Fields() As Dictionary(Of String, ObjectTypeFieldDefinition)
        Get
            Return m_FieldsById
        End Get
    End Property

    ''' <summary>
    ''' Tries the exact key, then the upper-cased key. "name" finds a field stored as "NAME", but a
    ''' key stored in mixed case is found only by its exact spelling, and no match returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property Field(ByVal Name As String) As ObjectTypeFieldDefinition
        Get
            If m_FieldsByName.ContainsKey(Name) Then
                Return m_FieldsByName(Name)
            ElseIf m_FieldsByName.ContainsKey(Name.ToUpper) Then
                Return m_FieldsByName(Name.ToUpper)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds a new dictionary on each call from all fields, default ones included, so changing it
    ''' does not change the type.
    ''' </summary>
    Public ReadOnly Property SortFields() As Dictionary(Of String, ObjectTypeFieldDefinition)
        Get
            Dim dReturn As New Dictionary(Of String, ObjectTypeFieldDefinition)
            For Each dField As ObjectTypeFieldDefinition In m_FieldsById.Values
                If dField.IsSort Then dReturn.Add(dField.Id, dField)
            Next
            Return dReturn
        End Get
    End Property

    Public ReadOnly Property ConverterFields() As Dictionary(Of String, ObjectTypeFieldDefinition)
        Get
            Dim dReturn As New Dictionary(Of String, ObjectTypeFieldDefinition)
            For Each dField As ObjectTypeFieldDefinition In m_FieldsById.Values
                If dField.ConverterInstance IsNot Nothing Then dReturn.Add(dField.Id, dField)
            Next
            Return dReturn
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the type has no field rows, so callers must test for it.
    ''' </summary>
    Public ReadOnly Property Properties() As Dictionary(Of String, ObjectTypeFieldDefinition)
        Get
            Return m_Properties
        End Get
    End Property

    Public ReadOnly Property Aggregations() As SortedDictionary(Of String, ObjectTypeFieldDefinition)
        Get
            Return m_Aggregations
        End Get
    End Property

    Public Property NewHid() As String
        Get
            Return m_NewHid
        End Get
        Set(ByVal value As String)
            m_NewHid = value
        End Set
    End Property

    Public Property NewHidPattern() As String
        Get
            Return m_NewHidPattern
        End Get
        Set(ByVal value As String)
            m_NewHidPattern = value
        End Set
    End Property

    Public Property NewEditId() As Nullable(Of Guid)
        Get
            Return m_NewEditId
        End Get
        Set(ByVal value As Nullable(Of Guid))
            m_NewEditId = value
        End Set
    End Property

    Public Property EditId() As Nullable(Of Guid)
        Get
            Return m_EditId
        End Get
        Set(ByVal value As Nullable(Of Guid))
            m_EditId = value
        End Set
    End Property

    Public Property SpezEditId() As Nullable(Of Guid)
        Get
            Return m_SpezEditId
        End Get
        Set(ByVal value As Nullable(Of Guid))
            m_SpezEditId = value
        End Set
    End Property

    Public Property Image() As TORRANORImageAssign
        Get
            Return m_Image
        End Get
        Set(ByVal value As TORRANORImageAssign)
            m_Image = value
        End Set
    End Property

    Public Property DefaultFieldsAreProperties() As Boolean
        Get
            Return m_DefaultFieldsAreProperties
        End Get
        Set(ByVal value As Boolean)
            m_DefaultFieldsAreProperties = value
        End Set
    End Property

    Public Property AllowSubElements() As Boolean
        Get
            Return m_AllowSubElements
        End Get
        Set(ByVal value As Boolean)
            m_AllowSubElements = value
        End Set
    End Property

    Public Property PositioningSymbolReference() As String
        Get
            Return m_PositioningSymbolReference
        End Get
        Set(ByVal value As String)
            m_PositioningSymbolReference = value
        End Set
    End Property

    ''' <summary>
    ''' Gets a new HID - when there is a special need for the ParentViewHID, use the overload with ParentHID and ParentViewHID
    ''' </summary>
    ''' <param name="ds">An XMLStructure.ISHDataSource to use</param>
    ''' <param name="ParentHID">The ParentHID to use, empty string for root node</param>
    ''' <returns>The new HID</returns>
    Public Function GetNewHid(ByVal ds As XMLStructure.ISHDataSource, ByVal ParentHID As String) As String
        ' Passes an empty parent view HID, so @parentviewhid becomes an empty string.
        Return GetNewHid(ds, ParentHID, String.Empty)
    End Function

    ''' <summary>
    ''' Gets a new HID - when there is a special need for the ParentViewHID, use the overload with ParentHID and ParentViewHID
    ''' </summary>
    ''' <param name="ds">An XMLStructure.ISHDatasource to use</param>
    ''' <param name="parentHID">The HID of the parent</param>
    ''' <param name="parentViewHid">The View-HID of the parent</param>
    ''' <returns>A new HID</returns>
    Public Function GetNewHid(ByVal ds As XMLStructure.ISHDataSource, ByVal parentHID As String, ByVal parentViewHid As String) As String
        ' Nothing also compares equal to String.Empty here, so a missing rule throws as well. The
        ' prefix, in any letter case, picks the method. SQL_NOINC: does not start with SQL:, so
        ' only SQL: reaches the increment below.
        If m_NewHid = String.Empty Then Throw New InvalidOperationException("Neue HID kann nicht erstellt werden, da keine Funktion hinterlegt wurde.")
        If m_NewHid.ToUpper.StartsWith("SQL:") OrElse m_NewHid.ToUpper.StartsWith("SQL_NOINC:") Then
            ' SQL_NOINC: and SQL: are removed wherever they appear, ignoring case.
            Dim sql As String = Microsoft.VisualBasic.Strings.Replace(Microsoft.VisualBasic.Strings.Replace(m_NewHid, "SQL_NOINC:", "", Compare:=CompareMethod.Text), "SQL:", "", Compare:=CompareMethod.Text)
            Dim lParams As New List(Of DbParameter)
            ' Example: parent "A-7" gives @parenthid "A-7-" and @intend one more than that HID's
            ' Level, and a query result "3" becomes "A-7-3" before any increment. With no parent,
            ' @parenthid is "" and @intend is 0.
            lParams.Add(ds.GetNewParameter("@parenthid", If(parentHID = String.Empty, "", parentHID & "-") _
                                                        ))
            lParams.Add(ds.GetNewParameter("@typeid", TypeId))
            lParams.Add(ds.GetNewParameter("@intend", If(parentHID = String.Empty, 0, CType(parentHID, HID).Level + 1)))
            ' The parent view HID feeds only this parameter; the returned HID is prefixed with
            ' parentHID alone.
            lParams.Add(ds.GetNewParameter("@parentviewhid", If(parentViewHid = String.Empty, "", parentViewHid & "-")))
            Dim sReturn As String = ds.GetValue(sql, lParams.ToArray).ToString
            sReturn = If(parentHID = String.Empty, "", parentHID & "-") & sReturn
            If m_NewHid.ToUpper.StartsWith("SQL:") Then sReturn = CType(sReturn, HID).Increment
            Return sReturn

        ElseIf m_NewHid.ToUpper.StartsWith("TEXT:") Then
            Dim sNewHid As String
            ' Substring(5) drops the five-character TEXT: prefix, so "TEXT: 01" under parent "A"
            ' yields "A-01", which is then passed through the HID conversion and back to a string.
            sNewHid = m_NewHid.Substring(5).Trim
            sNewHid = If(parentHID = String.Empty, "", parentHID & "-") & sNewHid
            sNewHid = CType(sNewHid, HID)
            Return sNewHid
        ElseIf m_NewHid.ToUpper.StartsWith("GUID:") Then
            Dim sNewHid As String
            ' Dashes become colons, so the GUID adds no extra "-" separators beyond the one placed
            ' between parent and child.
            sNewHid = System.Guid.NewGuid.ToString.Replace("-", ":")
            sNewHid = If(parentHID = String.Empty, "", parentHID & "-") & sNewHid
            sNewHid = CType(sNewHid, HID)
            Return sNewHid
        ElseIf m_NewHid.ToUpper.StartsWith("NEXTFROMPARENT:") Then
            ' This rule produces no HID here; callers receive an empty string.
            Return String.Empty
        Else
            ' Any other prefix throws.
            Throw New NotImplementedException("Der aktuelle Type wird nicht unterstützt.")
        End If
    End Function

    Public ReadOnly Property HasAggregations() As Boolean
        Get
            ' Tests for Nothing because the collection exists only once field rows were found.
            Return m_Aggregations IsNot Nothing AndAlso m_Aggregations.Count > 0
        End Get
    End Property

    Public ReadOnly Property HasFields() As Boolean
        Get
            Return m_FieldsById IsNot Nothing AndAlso m_FieldsById.Count > 0
        End Get
    End Property

    Public Property NameExpression() As String
        Get
            Return m_NameExpression
        End Get
        Set(ByVal value As String)
            m_NameExpression = value
        End Set
    End Property

    Public ReadOnly Property HasNameExpression() As Boolean
        Get
            ' Nothing also counts as empty in this comparison.
            Return m_NameExpression <> String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the type has no table name.
    ''' </summary>
    Public ReadOnly Property FullSelectJoinSql() As String
        Get
            Return m_FullSelectJoinSql
        End Get
    End Property
End Class
