''' <summary>
''' Describes one field of an object type, covering its storage type, length, display name,
''' category, lookup links, sort settings and flags. Instances come either from the constructor or
''' from FromRow, which maps a DataRow's columns and tolerates DBNull or missing columns for several
''' of them. A shared dictionary of built-in fields, keyed by name, is filled lazily on the first
''' read of DefaultFieldsByName. The constructor consults that dictionary to set IsDefault, so the
''' result depends on whether it has been filled yet. A second shared dictionary caches one
''' IValueConverter per converter type, which every definition naming that type reuses through
''' ConverterInstance.
''' </summary>
Public Class ObjectTypeFieldDefinition
    Private m_Id As String
    Private m_TypeUid As Guid
    Private m_IsDefault As Boolean
    Private m_Name As String
    Private m_Type As String
    Private m_Length As Integer?
    Private m_IsProperty As Boolean
    Private m_IsVirtual As Boolean
    Private m_IsVisible As Boolean
    Private m_IsReadOnly As Boolean
    Private m_AggregationExpression As String
    Private m_Category As String
    Private m_CategoryExpression As String
    Private m_DisplayName As String
    Private m_LookUpId As Integer?
    Private m_LookUpBerId As String
    Private m_DefaultValue As String
    Private m_IsSort As Boolean
    Private m_SortOrder As Integer
    Private m_SortByValue As Boolean
    Private m_ListValueConverterType As System.Type
    Private m_TableName As String
    Public Property IsRequired As Boolean = False

    ''' <summary>
    ''' Shared by all instances and keyed by the exact upper-case names passed to AddDefaultField.
    ''' The default comparer is case-sensitive, which is why the constructor upper-cases the name
    ''' before looking it up.
    ''' </summary>
    Private Shared m_DefaultFieldsByName As New Dictionary(Of String, ObjectTypeFieldDefinition)
    ''' <summary>
    ''' Holds one converter object per converter type, created in FromRow and reused by every
    ''' definition that names the same type.
    ''' </summary>
    Private Shared m_ConverterInstances As New Dictionary(Of System.Type, System.Windows.Data.IValueConverter)

    Public Shared ReadOnly Property DefaultFieldsByName As Dictionary(Of String, ObjectTypeFieldDefinition)
        Get
            ' The dictionary is filled on first access. Both AddDefaultField overloads skip names
            ' that are already present, so calling the initializer again adds nothing and does not
            ' throw.
            If m_DefaultFieldsByName.Count = 0 Then
                InitializeDefaultFieldDefinitions()
            End If
            Return m_DefaultFieldsByName
        End Get
    End Property

    ''' <summary>
    ''' Ids count down from -1, giving the 22 built-in fields the string ids "-1" for UID through
    ''' "-22" for AUSDAT.
    ''' </summary>
    Friend Shared Sub InitializeDefaultFieldDefinitions()
        Dim fieldId As Integer = -1
        AddDefaultField(fieldId, "UID", "Eindeutiger Schlüssel")
        fieldId -= 1
        AddDefaultField(fieldId, "RKV_ID", "Rkv Id")
        fieldId -= 1
        AddDefaultField(fieldId, "GEWERK_ID", "Gewerk Id")
        fieldId -= 1
        ' HID, NAME and SERIALNR2 are the only built-in fields created with isProperty set to
        ' True.
        AddDefaultField(fieldId, "HID", "Hierachischer Schlüssel", True)
        fieldId -= 1
        AddDefaultField(fieldId, "HID_TYPEID", "Hierachischer Schlüssel Typ")
        fieldId -= 1
        AddDefaultField(fieldId, "TYPE_UID", "Typ Id")
        fieldId -= 1
        AddDefaultField(fieldId, "STATE", "Status Id")
        fieldId -= 1
        AddDefaultField(fieldId, "CHILDS", "Unterelemente")
        fieldId -= 1
        AddDefaultField(fieldId, "INTEND", "Ebene")
        fieldId -= 1

        AddDefaultField(fieldId, "NAME", "Name", True)
        fieldId -= 1
        AddDefaultField(fieldId, "DESCRIPTION", "Beschreibung")
        fieldId -= 1
        AddDefaultField(fieldId, "COMMENT", "Kommentar")
        fieldId -= 1
        AddDefaultField(fieldId, "SERIALNR", "Seriennummer")
        fieldId -= 1
        AddDefaultField(fieldId, "SERIALNR2", "Seriennummer 2", True)
        fieldId -= 1
        ' AMOUNT uses the generic overload, so its Type is "System.Int32". Every other built-in
        ' field gets "System.String".
        AddDefaultField(Of Integer)(fieldId, "AMOUNT", "Anzahl / Stückzahl")
        fieldId -= 1
        AddDefaultField(fieldId, "SORT_VALUE", "Sortierung")
        fieldId -= 1
        AddDefaultField(fieldId, "CHUID", "Änderungsbenutzer")
        fieldId -= 1
        AddDefaultField(fieldId, "CHDAT", "Änderungsdatum")
        fieldId -= 1
        AddDefaultField(fieldId, "CRUID", "Erstellungsbenutzer")
        fieldId -= 1
        AddDefaultField(fieldId, "CRDAT", "Erstellungsdatum")
        fieldId -= 1
        AddDefaultField(fieldId, "PREDECESSOR", "Vorgänger")
        fieldId -= 1
        AddDefaultField(fieldId, "AUSDAT", "Ausscheidungsdatum")
        fieldId -= 1
    End Sub

    ''' <summary>
    ''' Every built-in field gets length 500, an empty aggregation expression (so IsAggreation is
    ''' False), and the category "Standardeigenschaften". It is also visible, not virtual, not
    ''' sorted, not read-only, with sort order 100 and no default value.
    ''' </summary>
    Private Shared Sub AddDefaultField(Id As Integer, Name As String, DisplayName As String, Optional isProperty As Boolean = False)
        If Not m_DefaultFieldsByName.ContainsKey(Name) Then
            m_DefaultFieldsByName.Add(Name, New ObjectTypeFieldDefinition(CStr(Id), Guid.Empty, Name, GetType(String).FullName, 500, isProperty, String.Empty, "Standardeigenschaften", DisplayName, Nothing, Nothing, False, True, False, 100, False, False, Nothing))
            ' This is set explicitly because the constructor's IsDefault check runs before the new
            ' entry is added, so it yields False for a name that is not yet in the dictionary.
            m_DefaultFieldsByName(Name).m_IsDefault = True
        End If
    End Sub

    ''' <summary>
    ''' Works like the non-generic overload but takes the field type from T, and isProperty is
    ''' always False.
    ''' </summary>
    Private Shared Sub AddDefaultField(Of T)(Id As Integer, Name As String, DisplayName As String)
        If Not m_DefaultFieldsByName.ContainsKey(Name) Then
            m_DefaultFieldsByName.Add(Name, New ObjectTypeFieldDefinition(CStr(Id), Guid.Empty, Name, GetType(T).FullName, 500, False, String.Empty, "Standardeigenschaften", DisplayName, Nothing, Nothing, False, True, False, 100, False, False, Nothing))
            m_DefaultFieldsByName(Name).m_IsDefault = True
        End If
    End Sub

    Public Sub New(Id As String, typeUid As Guid, Name As String, Type As String, Length As Integer?, IsProperty As Boolean, AggregationExpression As String,
                   Category As String, DisplayName As String, LookupId As Integer?, LookupBerId As String,
                   IsVirtual As Boolean, IsVisible As Boolean, IsSort As Boolean, SortOrder As Integer, SortByValue As Boolean, isReadOnly As Boolean, defaultValue As String)
        m_Id = Id
        m_TypeUid = typeUid
        m_Name = Name
        m_Type = Type
        m_Length = Length
        m_IsProperty = IsProperty
        m_Category = Category
        m_DisplayName = DisplayName
        m_LookUpId = LookupId
        m_LookUpBerId = LookupBerId
        m_AggregationExpression = AggregationExpression
        m_IsVirtual = IsVirtual
        m_IsVisible = IsVisible
        m_IsReadOnly = isReadOnly
        m_DefaultValue = defaultValue
        m_IsSort = IsSort
        m_SortOrder = SortOrder
        m_SortByValue = SortByValue

        ' Name must not be Nothing because ToUpper is called on it. For example, "name" becomes
        ' "NAME" and matches the built-in entry. This reads the private dictionary rather than
        ' DefaultFieldsByName, so nothing is loaded here, and before the built-ins are loaded
        ' every new definition gets False.
        m_IsDefault = m_DefaultFieldsByName.ContainsKey(Name.ToUpper)
    End Sub

    ''' <summary>
    ''' ID, NAME, TYPE, IS_PROPERTY, CATEGORY, IS_VIRTUAL, IS_VISIBLE, IS_SORT, SORTORDER and
    ''' SORTBYVALUE must exist and, apart from ID, must not be DBNull, since CStr, CBool and CInt
    ''' fail on DBNull. LENGTH and LOOKUP_ID map DBNull to Nothing, so a LENGTH of DBNull gives
    ''' Length Nothing and 50 gives 50. IS_READONLY treats DBNull as False. ToString turns DBNull in
    ''' the text columns into an empty string.
    ''' </summary>
    Friend Shared Function FromRow(dr As DataRow, typeUid As Guid) As ObjectTypeFieldDefinition
        Dim def As New ObjectTypeFieldDefinition(dr("ID").ToString, typeUid, CStr(dr("NAME")), CStr(dr("TYPE")), CType(If(IsDBNull(dr("LENGTH")), Nothing, dr("LENGTH")), Integer?), CBool(dr("IS_PROPERTY")), dr("AGGREGATION_EXPRESSION").ToString, CStr(dr("CATEGORY")),
            dr("DISPLAY_NAME").ToString, CType(If(IsDBNull(dr("LOOKUP_ID")), Nothing, dr("LOOKUP_ID")), Integer?), CStr(If(IsDBNull(dr("LOOKUP_BERID")), Nothing, dr("LOOKUP_BERID"))),
            CBool(dr("IS_VIRTUAL")), CBool(dr("IS_VISIBLE")), CBool(dr("IS_SORT")), CInt(dr("SORTORDER")), CBool(dr("SORTBYVALUE")), Not IsDBNull(dr("IS_READONLY")) AndAlso CBool(dr("IS_READONLY")), dr("DEFAULTVALUE").ToString)
        ' The columns checked from here on are optional. When one is absent, its property keeps
        ' its default value.
        If dr.Table.Columns.Contains("CATEGORY_EXPRESSION") Then
            def.CategoryExpression = dr("CATEGORY_EXPRESSION").ToString()
        End If
        If dr.Table.Columns.Contains("LISTVALUE_CONVERTER_TYPE") AndAlso Not IsDBNull(dr("LISTVALUE_CONVERTER_TYPE")) AndAlso dr("LISTVALUE_CONVERTER_TYPE").ToString <> String.Empty Then
            ' The arguments mean throwOnError False and ignoreCase True, so an unresolvable type
            ' name yields Nothing. In that case the definition simply has no converter.
            Dim convType = System.Type.GetType(dr("LISTVALUE_CONVERTER_TYPE").ToString, False, True)
            If convType IsNot Nothing Then
                def.m_ListValueConverterType = convType
                If Not m_ConverterInstances.ContainsKey(convType) Then
                    ' The False argument limits the search to public constructors, so the type
                    ' needs a public parameterless constructor. The CType cast fails if the type
                    ' does not implement IValueConverter.
                    Dim cnvInst = CType(Activator.CreateInstance(convType, False), System.Windows.Data.IValueConverter)
                    m_ConverterInstances.Add(convType, cnvInst)
                End If
            End If
        End If

        If dr.Table.Columns.Contains("IS_REQUIRED") Then
            ' A DBNull in IS_REQUIRED counts as not required.
            def.IsRequired = CBool(If(IsDBNull(dr("IS_REQUIRED")), False, dr("IS_REQUIRED")))
        End If
        If dr.Table.Columns.Contains("TABLE_NAME") Then
            def.TableName = dr("TABLE_NAME").ToString()
        End If

        Return def
    End Function

    Public Property IsDefault As Boolean
        Set(value As Boolean)
            m_IsDefault = value
        End Set
        Get
            Return m_IsDefault
        End Get
    End Property

    Public ReadOnly Property Id As String
        Get
            Return m_Id
        End Get
    End Property

    Public Property Name As String
        Set(value As String)
            m_Name = value
        End Set
        Get
            Return m_Name
        End Get
    End Property

    Public Property Type As String
        Set(value As String)
            m_Type = value
        End Set
        Get
            Return m_Type
        End Get
    End Property

    Public Property Length As Integer?
        Set(value As Integer?)
            m_Length = value
        End Set
        Get
            Return m_Length
        End Get
    End Property

    Public Property IsProperty As Boolean
        Set(value As Boolean)
            m_IsProperty = value
        End Set
        Get
            Return m_IsProperty
        End Get
    End Property

    ''' <summary>
    ''' Under VB string comparison Nothing equals String.Empty, so both a missing and an empty
    ''' expression yield False.
    ''' </summary>
    Public ReadOnly Property IsAggreation As Boolean
        Get
            Return m_AggregationExpression <> String.Empty
        End Get
    End Property

    Public Property AggregationExpression As String
        Set(value As String)
            m_AggregationExpression = value
        End Set
        Get
            Return m_AggregationExpression
        End Get
    End Property

    Public Property IsVirtual As Boolean
        Set(value As Boolean)
            m_IsVirtual = value
        End Set
        Get
            Return m_IsVirtual
        End Get
    End Property

    Public Property IsVisible As Boolean
        Set(value As Boolean)
            m_IsVisible = value
        End Set
        Get
            Return m_IsVisible
        End Get
    End Property

    Public Property Category As String
        Set(value As String)
            m_Category = value
        End Set
        Get
            Return m_Category
        End Get
    End Property

    Public Property CategoryExpression As String
        Set(value As String)
            m_CategoryExpression = value
        End Set
        Get
            Return m_CategoryExpression
        End Get
    End Property

    Public Property DisplayName As String
        Set(value As String)
            m_DisplayName = value
        End Set
        Get
            ' Under VB string comparison Nothing equals String.Empty, so both Nothing and "" fall
            ' back to Name. For example, a field named "CHDAT" with an empty display name shows
            ' "CHDAT".
            If m_DisplayName = String.Empty Then
                Return Name
            Else
                Return m_DisplayName
            End If
        End Get
    End Property

    Public Property LookupTypeId As Integer?
        Set(value As Integer?)
            m_LookUpId = value
        End Set
        Get
            Return m_LookUpId
        End Get
    End Property

    Public Property LookupBerId As String
        Set(value As String)
            m_LookUpBerId = value
        End Set
        Get
            Return m_LookUpBerId
        End Get
    End Property

    Public Property IsSort As Boolean
        Set(value As Boolean)
            m_IsSort = value
        End Set
        Get
            Return m_IsSort
        End Get
    End Property

    Public Property SortOrder As Integer
        Set(value As Integer)
            m_SortOrder = value
        End Set
        Get
            Return m_SortOrder
        End Get
    End Property

    Public Property SortByValue As Boolean
        Set(value As Boolean)
            m_SortByValue = value
        End Set
        Get
            Return m_SortByValue
        End Get
    End Property

    Public Property IsReadOnly As Boolean
        Set(value As Boolean)
            m_IsReadOnly = value
        End Set
        Get
            Return m_IsReadOnly
        End Get
    End Property

    Public Property DefaultValue As String
        Set(value As String)
            m_DefaultValue = value
        End Set
        Get
            Return m_DefaultValue
        End Get
    End Property

    Public Property TableName As String
        Set(value As String)
            m_TableName = value
        End Set
        Get
            Return m_TableName
        End Get
    End Property

    Public ReadOnly Property ConverterInstance As System.Windows.Data.IValueConverter
        Get
            ' This returns the shared cached instance for the field's converter type. When FromRow
            ' resolved no converter type, or the definition was built directly through the
            ' constructor, it returns Nothing.
            If m_ListValueConverterType IsNot Nothing AndAlso m_ConverterInstances.ContainsKey(m_ListValueConverterType) Then
                Return m_ConverterInstances(m_ListValueConverterType)
            End If
            Return Nothing
        End Get
    End Property
End Class
