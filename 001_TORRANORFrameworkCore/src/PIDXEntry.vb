' Maps one row of the ISH_TORRANOR.PIDX table to a tree node with a HID key, type ids, names,
' state, sort data and descriptive fields, plus a parent link and a child dictionary. Entries are
' built from a DataRow or a DbDataReader through the generic FromRow/FromReader factories. These
' create the requested subtype and call the overridable *Internal mapping, which ends in
' Newinternal. LoadChildren fills Children from DataElements.SelectElements, and WriteToDB writes
' the entry back through InsertUpateManager, adding creation columns only when inserting. Column
' names and the reader ordinals, which are cached once for every entry, sit in the nested
' PIDXFields structure.
Imports ISH
Imports ISH.BLL
Imports ISH.XMLStructure

Public Class PIDXEntry

	Private m_GUID As String
       ''' <summary>
       ''' Assigned from a String through the HID widening conversion, so it wraps the raw key text.
       ''' </summary>
       Private m_HID As HID
       Private m_RkvId As String
       Private m_HIDTypeId As Short
       Private m_TypeUid As Guid
       ''' <summary>
       ''' Stored as Short although the constructors take Integer, so the implicit narrowing throws
       ''' on values outside the Short range.
       ''' </summary>
       Private m_Intend As Short
       Private m_State As PIDXEntryState
       ''' <summary>
       ''' Row count of children as read from the database; LoadChildren only queries when it is
       ''' above zero (or forced), and replaces it with the number actually loaded.
       ''' </summary>
       Protected m_ChildCount As Integer

       Private m_Name As String

       Private m_NameWE As String

	Private m_Desc As String

	Private m_Comment As String

	Private m_SerialNr As String

	Private m_SerialNr2 As String

	Private m_Amount As Integer

	''' <summary>
	''' Kept as a plain nullable integer; the SortType property converts it to and from
	''' PIDXEntrySortTypeEnum.
	''' </summary>
	Private m_SortType As Integer?
	Private m_SortExpression As String
	Private m_SortValue As String

       ''' <summary>
       ''' Nothing when the PREDECESSOR column is empty, otherwise the predecessor's HID.
       ''' </summary>
       Private m_Predecessor As HID
       Private m_AusDat As Date?

       Private m_Parent As PIDXEntry
       Private m_Children As Dictionary(Of String, PIDXEntry)
       Private m_Assigns As List(Of PIDXEntryAssign)

       ''' <summary>
       ''' The full ItemArray of the source DataRow, kept for subclasses; it is filled only by
       ''' FromRowInternal, not by the reader path.
       ''' </summary>
       Protected m_ObjectData As Object()

	''' <summary>
	''' Shared by every instance and subclass: once the first reader has been mapped, later readers
	''' reuse its cached ordinals, so they must return the columns in the same positions.
	''' </summary>
	Protected Shared OrdinalsInitialzed As Boolean = False

       ''' <summary>
       ''' Defaults to Guid.Empty and is written only when WriteToDB inserts.
       ''' </summary>
       Property REF_TEMPLATE_UID As Guid = System.Guid.Empty

       ''' <summary>
       ''' Parameterless constructor required by the New constraint of FromRow(Of TEntry) and
       ''' FromReader(Of TEntry); such instances get their data afterwards from FromRowInternal or
       ''' FromReaderInternal.
       ''' </summary>
       Public Sub New()

       End Sub

       Public Sub New(GUID As String, HID As String, HIDTypeId As Integer, TypeUid As Guid, Name As String, NameWE As String, Optional ChildCount As Integer = 0, Optional State As PIDXEntryState = PIDXEntryState.None, Optional Intend As Integer = 0, Optional Parent As PIDXEntry = Nothing)
           Newinternal(GUID, HID, HIDTypeId, TypeUid, Name, NameWE, ChildCount, State, Intend, Parent)
       End Sub

       ''' <summary>
       ''' Uses device.Name for both Name and NameWE, HID type id 0 and the device HID's Level as
       ''' indent, so "A-B-C" gives Intend 2.
       ''' </summary>
       Public Sub New(device As ITGADevice, State As PIDXEntryState)
           Newinternal(device.UID.ToString(), device.HID, 0, device.TypeUID, device.Name, device.Name, 0, State, device.HID.Level, Nothing)
       End Sub

       ''' <summary>
       ''' Single place that sets the identity fields, shared by both constructors and both mapping
       ''' paths; overriding it lets a subclass capture the same values.
       ''' </summary>
       Protected Overridable Sub Newinternal(GUID As String, HID As String, HIDTypeId As Integer, TypeUid As Guid, Name As String, NameWE As String, ChildCount As Integer, State As PIDXEntryState, Intend As Integer, Parent As PIDXEntry)
           Me.m_GUID = GUID
           Me.m_HID = HID
           Me.m_HIDTypeId = HIDTypeId
           Me.m_TypeUid = TypeUid
           Me.m_Name = Name
           Me.m_NameWE = NameWE
           Me.m_Parent = Parent
           Me.m_State = State
           Me.m_Intend = Intend
           Me.m_ChildCount = ChildCount
       End Sub

       Public Property Parent As PIDXEntry
           Get
               Return Me.m_Parent
           End Get
           Set(value As PIDXEntry)
               Me.m_Parent = value
           End Set
       End Property

       ''' <summary>
       ''' Created on first access, so reading Count on an entry that never loaded children yields 0
       ''' rather than failing.
       ''' </summary>
       Public ReadOnly Property Children() As Dictionary(Of String, PIDXEntry)
           Get
               If Me.m_Children Is Nothing Then
                   Me.m_Children = New Dictionary(Of String, PIDXEntry)
               End If
               Return Me.m_Children
           End Get
       End Property


       Public ReadOnly Property GUID() As String
           Get
               Return m_GUID
           End Get
       End Property


       Public ReadOnly Property HID() As HID
           Get
               Return m_HID
           End Get
       End Property

       Public Property RkvId() As String
           Get
               Return m_RkvId
           End Get
           Set(value As String)
               m_RkvId = value
           End Set
       End Property

       Public ReadOnly Property HIDTypeId() As Integer
           Get
               Return m_HIDTypeId
           End Get
       End Property

       Public ReadOnly Property TypeId() As Guid
           Get
               Return m_TypeUid
           End Get
       End Property

       Public ReadOnly Property State() As PIDXEntryState
           Get
               Return m_State
           End Get
       End Property

       Public ReadOnly Property Intend() As Short
           Get
               Return m_Intend
           End Get
       End Property

	''' <summary>
	''' Returns Nothing while no sort type has been set; SORT_TYPE NULL in the database leaves it
	''' that way.
	''' </summary>
	Public Property SortType() As PIDXEntrySortTypeEnum?
		Get
			If Not Me.m_SortType Is Nothing Then
				Return CType(Me.m_SortType, PIDXEntrySortTypeEnum)
			Else
				Return Nothing
			End If
		End Get
		Set(value As PIDXEntrySortTypeEnum?)
			Me.m_SortType = value
		End Set
	End Property

	Public Property SortExpression() As String
		Get
			Return Me.m_SortExpression
		End Get
		Set(value As String)
			Me.m_SortExpression = value
		End Set
	End Property

	Public Property SortValue() As String
		Get
			Return Me.m_SortValue
		End Get
		Set(value As String)
			Me.m_SortValue = value
		End Set
	End Property

	''' <summary>
	''' Created on first access; nothing in this class adds to it.
	''' </summary>
	Public ReadOnly Property Assigns() As List(Of PIDXEntryAssign)
		Get
			If Me.m_Assigns Is Nothing Then
				Me.m_Assigns = New List(Of PIDXEntryAssign)
			End If
			Return Me.m_Assigns
		End Get
       End Property

       Public Property Name As String
           Get
               Return Me.m_Name
           End Get
           Set(value As String)
               Me.m_Name = value
           End Set
       End Property

       Public Property NameWE As String
           Get
               Return Me.m_NameWE
           End Get
           Set(value As String)
               Me.m_NameWE = value
           End Set
       End Property

       Public Property Desc As String
           Get
               Return Me.m_Desc
           End Get
           Set(value As String)
               Me.m_Desc = value
           End Set
       End Property

       Public Property Comment As String
           Get
               Return Me.m_Comment
           End Get
           Set(value As String)
               Me.m_Comment = value
           End Set
       End Property

       Public Property SerialNr As String
           Get
               Return Me.m_SerialNr
           End Get
           Set(value As String)
               Me.m_SerialNr = value
           End Set
       End Property

       Public Property SerialNr2 As String
           Get
               Return Me.m_SerialNr2
           End Get
           Set(value As String)
               Me.m_SerialNr2 = value
           End Set
       End Property

       Public Property Amount As Integer
           Get
               Return Me.m_Amount
           End Get
           Set(value As Integer)
               Me.m_Amount = value
           End Set
       End Property

       Public Property Predecessor As HID
           Get
               Return Me.m_Predecessor
           End Get
           Set(value As HID)
               Me.m_Predecessor = value
           End Set
       End Property

       Public Property AusDat As Date?
           Get
               Return Me.m_AusDat
           End Get
           Set(value As Date?)
               Me.m_AusDat = value
           End Set
       End Property

       ''' <summary>
       ''' Loads child entries from the database into Children, keyed by each child's HID string;
       ''' any failure is caught and reported through LogHandler instead of being thrown.
       ''' </summary>
       Public Overridable Sub LoadChildren(ds As ISHDataSource, appSpace As ApplicationSpace, force As Boolean)
           Try
               ' Without force an entry whose stored child count is 0 is skipped, so no query is
               ' made for leaves.
               If Me.m_ChildCount > 0 OrElse force Then
                   If force Then
                       ' Clearing first lets a forced reload replace the children; a non-forced
                       ' second load keeps the old keys, and adding the same HID again throws,
                       ' which ends in the catch below.
                       Children.Clear()
                   End If
                   Dim tmpList = DataElements.SelectElements(ds, appSpace, Me)
                   For Each entry In tmpList
					Me.Children.Add(entry.HID, entry)
				Next
                   ' After a load the count reflects what is in memory, e.g. a stored 5 with 3
                   ' rows returned becomes 3.
                   Me.m_ChildCount = Me.Children.Count
               End If
           Catch ex As Exception
               LogHandler.ShowError(GetType(PIDXEntry), "Unterelemente konnten nicht geladen werden!" & vbNewLine & ex.Message, ex)
           End Try
       End Sub

       Public Shared Function FromRow(dr As DataRow, Parent As PIDXEntry) As PIDXEntry
           Return FromRow(Of PIDXEntry)(dr, Parent)
       End Function

       ''' <summary>
       ''' Non-generic reader factory; its result is typed Object although it holds a PIDXEntry.
       ''' </summary>
       Public Shared Function FromReader(dr As System.Data.Common.DbDataReader, Parent As PIDXEntry) As Object
           Return FromReader(Of PIDXEntry)(dr, Parent)
       End Function

       ''' <summary>
       ''' Creates the concrete subtype with New and lets its overridable FromRowInternal fill it,
       ''' so subclasses extend the mapping without their own factory.
       ''' </summary>
       Public Shared Function FromRow(Of TEntry As {PIDXEntry, New})(dr As DataRow, Parent As TEntry) As TEntry
           Dim pd As New TEntry

           pd.FromRowInternal(dr, Parent)

           Return pd
       End Function

       Public Shared Function FromReader(Of TEntry As {PIDXEntry, New})(dr As System.Data.Common.DbDataReader, Parent As TEntry) As TEntry
           Dim pd As New TEntry

           pd.FromReaderInternal(dr, Parent)

           Return pd
       End Function

       ''' <summary>
       ''' Maps a DataRow by column name; the columns UID, HID, HID_TYPEID, TYPE_UID, CHILDS, STATE
       ''' and INTEND must be present and non-NULL for the conversions in Newinternal to succeed.
       ''' </summary>
       Protected Overridable Sub FromRowInternal(dr As DataRow, parent As PIDXEntry)
           ' A table that has NAMEWE fills NameWE from it, otherwise from NAME.
           Dim nameColumn = If(dr.Table.Columns.Contains(PIDXEntry.PIDXFields.NAMEWE), PIDXEntry.PIDXFields.NAMEWE, PIDXEntry.PIDXFields.NAME)
           ' Name prefers NAME_EXPR when the table has it, otherwise NAME, so a table with neither
           ' column fills both names from NAME.
           Dim nameExprColumn = If(dr.Table.Columns.Contains(PIDXEntry.PIDXFields.NAME_EXPR), PIDXEntry.PIDXFields.NAME_EXPR, PIDXEntry.PIDXFields.NAME)

           Newinternal(dr(PIDXEntry.PIDXFields.UID).ToString(), dr(PIDXEntry.PIDXFields.HID), dr(PIDXEntry.PIDXFields.HID_TYPEID), dr(PIDXEntry.PIDXFields.TYPEID), dr(nameExprColumn), dr(nameColumn), dr(PIDXEntry.PIDXFields.CHILDS), dr(PIDXEntry.PIDXFields.STATE), dr(PIDXEntry.PIDXFields.INTEND), parent)
           Me.m_ObjectData = dr.ItemArray
		Desc = If(dr(PIDXEntry.PIDXFields.DESCRIPTION).ToString, Nothing)
		Comment = If(dr(PIDXEntry.PIDXFields.COMMENT).ToString, Nothing)
		SerialNr = If(dr(PIDXEntry.PIDXFields.SERIALNR).ToString, Nothing)
		SerialNr2 = If(dr(PIDXEntry.PIDXFields.SERIALNR2).ToString, Nothing)

		' Text that is empty or not an integer gives 0; for example "12" gives 12 and "abc" gives
		' 0.
		Dim amount = dr(PIDXEntry.PIDXFields.AMOUNT).ToString
		If amount <> String.Empty Then
			Dim re As Integer
			If Integer.TryParse(amount, re) Then
				Me.Amount = re
			Else
				Me.Amount = 0
			End If
		Else
			Me.Amount = 0
		End If
		' Converted through CUInt before the enum cast, so a negative stored value throws here.
		If Not IsDBNull(dr(PIDXEntry.PIDXFields.SORT_TYPE)) Then
			Me.SortType = CType(CUInt(dr(PIDXEntry.PIDXFields.SORT_TYPE)), PIDXEntrySortTypeEnum)
		End If
		Me.SortExpression = dr(PIDXEntry.PIDXFields.SORT_EXPRESSION).ToString
		Me.SortValue = dr(PIDXEntry.PIDXFields.SORT_VALUE).ToString

           Me.RkvId = dr(PIDXEntry.PIDXFields.RKV_ID).ToString

           ' An empty PREDECESSOR leaves Predecessor as Nothing instead of an empty HID.
           Predecessor = If(dr(PIDXEntry.PIDXFields.PREDECESSOR).ToString = String.Empty, Nothing, New HID(dr(PIDXEntry.PIDXFields.PREDECESSOR)))
           ' A NULL AUSDAT gives an empty Date? rather than a default date.
           AusDat = If(IsDBNull(dr(PIDXEntry.PIDXFields.AUSDAT)), New Date?, dr(PIDXEntry.PIDXFields.AUSDAT))

       End Sub

       ''' <summary>
       ''' Maps a DbDataReader; the main columns are read by ordinal for speed, the remaining ones
       ''' by name.
       ''' </summary>
       Protected Overridable Sub FromReaderInternal(dr As System.Data.Common.DbDataReader, Parent As PIDXEntry)
           ' Ordinals are looked up only for the first reader ever mapped (see
           ' OrdinalsInitialzed).
           If Not OrdinalsInitialzed Then
               PIDXFields.CHILDS_Ord = dr.GetOrdinal(PIDXFields.CHILDS)
               PIDXFields.HID_Ord = dr.GetOrdinal(PIDXFields.HID)
               PIDXFields.HID_Type_Ord = dr.GetOrdinal(PIDXFields.HID_TYPEID)
               PIDXFields.INTEND_Ord = dr.GetOrdinal(PIDXFields.INTEND)
               PIDXFields.NAME_Ord = dr.GetOrdinal(PIDXFields.NAME)
               PIDXFields.NAMEWE_Ord = dr.GetOrdinal(PIDXFields.NAMEWE)
               PIDXFields.TYPEID_Ord = dr.GetOrdinal(PIDXFields.TYPEID)
               PIDXFields.UID_Ord = dr.GetOrdinal(PIDXFields.UID)
               PIDXFields.STATE_Ord = dr.GetOrdinal(PIDXFields.STATE)
               OrdinalsInitialzed = True
		End If


		' HID and NAMEWE are read with GetString, so those columns must hold non-NULL text;
		' TYPE_UID is read by name although its ordinal is cached in TYPEID_Ord.
		Newinternal(dr.GetValue(PIDXFields.UID_Ord).ToString(), dr.GetString(PIDXFields.HID_Ord), dr(PIDXFields.HID_Type_Ord), dr("TYPE_UID"), dr(PIDXFields.NAME_Ord), dr.GetString(PIDXFields.NAMEWE_Ord), dr(PIDXFields.CHILDS_Ord), dr(PIDXFields.STATE_Ord), dr(PIDXFields.INTEND_Ord), Parent)
           Desc = If(dr("DESCRIPTION").ToString, Nothing)
           Comment = If(dr("COMMENT").ToString, Nothing)
           SerialNr = If(dr("SERIALNR").ToString, Nothing)
           SerialNr2 = If(dr("SERIALNR2").ToString, Nothing)
           ' NULL AMOUNT gives 0; otherwise the value is converted to Integer without the text
           ' parsing used in FromRowInternal.
           Amount = If(Not IsDBNull(dr("AMOUNT")), dr("AMOUNT"), 0)
           If Not IsDBNull(dr("SORT_TYPE")) Then
               Me.SortType = CType(CUInt(dr("SORT_TYPE")), PIDXEntrySortTypeEnum)
           End If
           Me.SortExpression = dr("SORT_EXPRESSION").ToString
           Me.SortValue = dr("SORT_VALUE").ToString
           Me.RkvId = dr("RKV_ID").ToString

           Predecessor = If(dr("PREDECESSOR").ToString = String.Empty, Nothing, New HID(dr("PREDECESSOR")))
           AusDat = If(IsDBNull(dr("AUSDAT")), New Date?, dr("AUSDAT"))
       End Sub

       ''' <summary>
       ''' Writes the entry to ISH_TORRANOR.PIDX; on insert the creation columns are added, and in
       ''' both modes the editable fields and change stamp are written.
       ''' </summary>
       Public Sub WriteToDB(ds As ISHDataSource, Optional mode As InsertUpateManager.Mode = InsertUpateManager.Mode.Insert)
           Dim pidx As New InsertUpateManager(ds, "ISH_TORRANOR.PIDX")
           ' HID, type ids, creation stamp, template reference and indent are only written on
           ' insert, so an update never changes the entry's key or position.
           If mode = InsertUpateManager.Mode.Insert Then
               pidx.AddDataParameter(PIDXEntry.PIDXFields.HID, Me.HID.ToString)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.HID_TYPEID, Me.HIDTypeId)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.TYPEID, Me.TypeId)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.CRDAT, Now)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.CRUID, 0)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.REF_TEMPLATE_UID, Me.REF_TEMPLATE_UID)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.INTEND, Me.Intend)
           End If

           pidx.AddDataParameter(PIDXEntry.PIDXFields.NAME, Me.Name)
           pidx.AddDataParameter(PIDXEntry.PIDXFields.SERIALNR2, Me.SerialNr2)

           ' Writes the number of children currently in memory, not the stored count, so an entry
           ' whose children were never loaded writes 0.
           pidx.AddDataParameter(PIDXEntry.PIDXFields.CHILDS, Me.Children.Count)
           pidx.AddDataParameter(PIDXEntry.PIDXFields.STATE, Me.State)
           pidx.AddDataParameter(PIDXEntry.PIDXFields.CHUID, 0)
           pidx.AddDataParameter(PIDXEntry.PIDXFields.CHDAT, Now)
           pidx.AddDataParameter(PIDXEntry.PIDXFields.DESCRIPTION, Me.Desc)
           pidx.AddDataParameter(PIDXEntry.PIDXFields.COMMENT, Me.Comment)

           ' The UID goes through AddConditionalParameter with the mode, unlike the data columns
           ' above.
           pidx.AddConditionalParameter(PIDXEntry.PIDXFields.UID, Me.GUID, mode)
           pidx.PerformMode(mode, False, 0)
       End Sub

       ''' <summary>
       ''' Variant that compares against existingData and, in update mode, writes only when the name
       ''' differs; Desc and Comment are not written here, and SerialNr2 only on insert.
       ''' </summary>
       Public Sub WriteToDB(ds As ISHDataSource, existingData As PIDXEntry, Optional mode As InsertUpateManager.Mode = InsertUpateManager.Mode.Insert)
           Dim pidx As New InsertUpateManager(ds, "ISH_TORRANOR.PIDX")
           Dim somethingToUpdate As Boolean = False

           If mode = InsertUpateManager.Mode.Insert Then
               pidx.AddDataParameter(PIDXEntry.PIDXFields.HID, Me.HID.ToString)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.HID_TYPEID, Me.HIDTypeId)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.TYPEID, Me.TypeId)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.CRDAT, Now)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.CRUID, 0)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.REF_TEMPLATE_UID, Me.REF_TEMPLATE_UID)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.INTEND, Me.Intend)
               pidx.AddDataParameter(PIDXEntry.PIDXFields.SERIALNR2, Me.SerialNr2)
           End If

           ' A Nothing existingData counts as a change, so the name is always written in that
           ' case.
           If existingData Is Nothing OrElse existingData.Name <> Me.Name Then
               pidx.AddDataParameter(PIDXEntry.PIDXFields.NAME, Me.Name)
               somethingToUpdate = True
           End If

           pidx.AddDataParameter(PIDXEntry.PIDXFields.CHILDS, Me.Children.Count)
           pidx.AddDataParameter(PIDXEntry.PIDXFields.STATE, Me.State)
           pidx.AddDataParameter(PIDXEntry.PIDXFields.CHUID, 0)
           pidx.AddDataParameter(PIDXEntry.PIDXFields.CHDAT, Now)

           pidx.AddConditionalParameter(PIDXEntry.PIDXFields.UID, Me.GUID, mode)
           ' With mode Update and an unchanged name (e.g. both "Pump") no statement runs, so
           ' CHILDS, STATE and CHDAT stay as they are in the database.
           If mode = InsertUpateManager.Mode.Insert OrElse somethingToUpdate Then
               pidx.PerformMode(mode, False, 0)
           End If
       End Sub

       ''' <summary>
       ''' Orders entries by the text of their HID.
       ''' </summary>
       Friend Class PIDXEntrySorter
           Implements IComparer(Of PIDXEntry)

           ''' <summary>
           ''' Equal HID values give 0; otherwise the VB string comparison decides, which follows
           ''' the project's Option Compare setting, so "A-10" sorts before "A-2" under ordinal
           ''' comparison.
           ''' </summary>
           Public Function Compare(x As PIDXEntry, y As PIDXEntry) As Integer Implements IComparer(Of PIDXEntry).Compare
               If x.HID = y.HID Then
                   Return 0
               ElseIf x.HID.ToString > y.HID.ToString Then
                   Return 1
               Else
                   Return -1
               End If
           End Function
       End Class

       ''' <summary>
       ''' Column names used by both mapping paths and by WriteToDB, plus shared ordinal slots that
       ''' FromReaderInternal fills on its first run.
       ''' </summary>
       Public Structure PIDXFields
           Friend Const UID As String = "UID"
           Friend Const HID As String = "HID"
           Friend Const RKV_ID As String = "RKV_ID"
           Friend Const HID_TYPEID As String = "HID_TYPEID"
           Friend Const TYPEID As String = "TYPE_UID"
           Friend Const CHILDS As String = "CHILDS"
           Friend Const STATE As String = "STATE"
           Friend Const INTEND As String = "INTEND"
           Friend Const NAME As String = "NAME"
           Friend Const NAMEWE As String = "NAMEWE"
           Friend Const NAME_EXPR As String = "NAME_EXPR"
           Friend Const DESCRIPTION As String = "DESCRIPTION"
           Friend Const COMMENT As String = "COMMENT"
           Friend Const SERIALNR As String = "SERIALNR"
           Friend Const SERIALNR2 As String = "SERIALNR2"
           Friend Const AMOUNT As String = "AMOUNT"
           Friend Const PREDECESSOR As String = "PREDECESSOR"
           Friend Const AUSDAT As String = "AUSDAT"
           Friend Const SORT_TYPE As String = "SORT_TYPE"
		Friend Const SORT_EXPRESSION As String = "SORT_EXPRESSION"
		Friend Const SORT_VALUE As String = "SORT_VALUE"

           'unmapped fields
           Friend Const CREATEPARENT_HID As String = "CREATEPARENT_HID"
           Friend Const ASSIGN_UID As String = "ASSIGN_UID"
           Friend Const CHDAT As String = "CHDAT"
           Friend Const CHUID As String = "CHUID"
           Friend Const CRDAT As String = "CRDAT"
           Friend Const CRUID As String = "CRUID"
           Friend Const REF_TEMPLATE_UID As String = "REF_TEMPLATE_UID"

           Dim i As Integer
           ''' <summary>
           ''' Shared across all entries; they hold the positions found in the first reader mapped
           ''' and are not refreshed afterwards.
           ''' </summary>
           Public Shared UID_Ord As Integer
           Public Shared HID_Ord As Integer
           Public Shared HID_Type_Ord As Integer
           Public Shared TYPEID_Ord As Integer
           Public Shared CHILDS_Ord As Integer
           Public Shared STATE_Ord As Integer
           Public Shared INTEND_Ord As Integer
           Public Shared NAME_Ord As Integer
           Public Shared NAMEWE_Ord As Integer
           Public Shared CREATEPARENT_HID_Ord As Integer
           Public Shared ASSIGN_UID_Ord As Integer
       End Structure

   End Class
