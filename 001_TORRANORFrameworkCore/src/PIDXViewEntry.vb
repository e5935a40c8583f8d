' Builds tree nodes whose children come from a named database view through
' DataElements.SelectElementsFromView. When UseFMSRights is set, LoadChildren filters those
' children against two Shared caches, the user's allowed RKV keys and allowed OTYP ids, that are
' refilled only when the current user changes or a set is empty. FromRow and FromReader create
' entries from a DataRow or a DbDataReader. They fill the constructor fields first, then the
' descriptive and sort fields, and set CreateParent_HID and AssignUID only when those columns
' exist. LoadChildren depends on HID_TYPEID, HID and RkvId, which these factories fill.
Imports ISH.LogHandler
Imports ISH.XMLStructure
Imports ISH.BLL
Imports ISH.BLL.ISHObjects
Imports System.Data.Common
Imports ISH.PlugInLib

Public Class PIDXViewEntry
    Inherits PIDXEntry
    Property OriginalHID As String
    Property View_Name As String
    Property CreateParent_HID As String
    ''' <summary>
    ''' Copied onto each loaded child, so the rights filter also applies when that child loads its
    ''' own children.
    ''' </summary>
    Public Property UseFMSRights As Boolean = False
    ''' <summary>
    ''' These sets are Shared, so they are filled at the first filtered load for the current user.
    ''' Every later entry reuses them until a different user is current, which refills them.
    ''' </summary>
    Private Shared RKV_IDList As New HashSet(Of String)
    ''' <summary>
    ''' Holds integer OTYP ids that are compared against the HID of entries with HIDTypeId 30.
    ''' </summary>
    Private Shared OTYPList As New HashSet(Of Integer)
    ''' <summary>
    ''' The user ID the Shared sets were filled for; it starts as Nothing and is set on the first
    ''' filtered load.
    ''' </summary>
    Private Shared RightsUserID As String = Nothing

    Property AssignUID As String


    Sub New(ByVal GUID As String,
            ByVal HID As String,
            ByVal HIDTypeId As Integer,
            ByVal typeUid As Guid,
            ByVal Name As String,
            ByVal NameWE As String,
            ByVal ChildCount As Integer,
            ByVal State As PIDXEntryState,
            ByVal Intend As Integer,
            ByVal Parent As PIDXEntry)
        MyBase.New(GUID, HID, HIDTypeId, typeUid, Name, NameWE, ChildCount, State, Intend, Parent)
    End Sub

    Public Overrides Sub LoadChildren(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal force As Boolean)
        Try
            If Me.m_ChildCount > 0 OrElse force Then
                ' The view is queried before Children is cleared; unlike the template entry,
                ' children are always cleared here once loading is triggered.
                Dim tItems = DataElements.SelectElementsFromView(ds, Me.View_Name, Me, appSpace)
                Me.Children.Clear()
                If UseFMSRights Then
                    If UseFMSRights Then
                        ' A different current user than the one recorded empties both caches, so
                        ' the sets below are reloaded for that user.
                        Dim currentUserID As String = PlugInManager.Instance.SecurityProvider.CurrentUser.ID.ToString
                        If currentUserID <> RightsUserID Then
                            RKV_IDList.Clear()
                            OTYPList.Clear()
                            RightsUserID = currentUserID
                        End If
                        ' The refill runs whenever the set is empty, so a user with no allowed
                        ' rows triggers the query again on every load.
                        If RKV_IDList.Count = 0 Then
                            Dim AllowedRKV_FMS = ISH.BLL.FMCommon.GetProjectsByUserID(ds, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                            If AllowedRKV_FMS.Rows.Count > 0 Then
                                For Each rw As DataRow In AllowedRKV_FMS.Rows
                                    If Not RKV_IDList.Contains(rw("RKV_KEY").ToString) Then
                                        RKV_IDList.Add(rw("RKV_KEY").ToString)
                                    End If
                                Next
                            End If
                        End If

                        If OTYPList.Count = 0 Then
                            ' Allowed OTYP ids are looked up by the user's PNR, while the allowed
                            ' projects above use the user's ID.
                            Dim AllowedOTYP_FMS = ISH.BLL.FMCommon.GetOTYPByPNR(ds, PlugInManager.Instance.SecurityProvider.CurrentUser.PNR)
                            If AllowedOTYP_FMS.Rows.Count > 0 Then
                                For Each rw As DataRow In AllowedOTYP_FMS.Rows
                                    If Not OTYPList.Contains(CInt(rw("ID"))) Then
                                        OTYPList.Add(CInt(rw("ID")))
                                    End If
                                Next
                            End If
                        End If
                        For Each t As PIDXViewEntry In tItems
                            t.UseFMSRights = Me.UseFMSRights
                            ' Entries with HIDTypeId 30 are kept only if their HID is an allowed
                            ' OTYP id. Entries with type 2 are kept if their RkvId is empty or if
                            ' its first 14 characters are an allowed RKV key; a 20-character RkvId
                            ' is matched by its first 14. Every other type is kept.
                            If (t.HIDTypeId = 30 AndAlso OTYPList.Contains(t.HID)) OrElse (t.HIDTypeId = 2 AndAlso (RKV_IDList.Contains(If(t.RkvId.Length > 14, Left(t.RkvId, 14), t.RkvId)) OrElse t.RkvId = String.Empty)) OrElse (t.HIDTypeId <> 2 AndAlso t.HIDTypeId <> 30) Then
                                ' In the filtered branch a repeated HID replaces the earlier child
                                ' with the later one.
                                If Not Me.Children.ContainsKey(t.HID) Then
                                    Me.Children.Add(t.HID, t)
                                Else
                                    Me.Children(t.HID) = t
                                End If
                            End If
                        Next
                    End If
                Else
                    For Each t As PIDXViewEntry In tItems
                        ' Unfiltered children are added without the ContainsKey check used in the
                        ' filtered branch.
                        Me.Children.Add(t.HID, t)
                    Next
                End If

                Me.m_ChildCount = Me.Children.Count
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(PIDXViewEntry), _
                                 "Unterelemente konnten nicht geladen werden!" & ControlChars.NewLine & ex.Message, _
                                 ex)
        End Try
    End Sub


    Public Shared Overloads Function FromRow(ByVal dr As DataRow, ByVal Parent As PIDXEntry) As PIDXViewEntry
        ' The display Name prefers the NAME_EXPR column when the view provides it, while NameWE
        ' always takes the raw NAME.
        Dim NameField As String = If(dr.Table.Columns.Contains("NAME_EXPR"), "NAME_EXPR", "NAME")

        Dim k As New PIDXViewEntry(dr("UID").ToString, _
                               dr("HID").ToString, _
                               dr("HID_TYPEID"), _
                               dr("TYPE_UID"), _
                               dr(NameField).ToString, _
                               dr("NAME").ToString, _
                               dr("CHILDS"), _
                               dr("STATE"), _
                               dr("INTEND"), _
                               Parent)
        ' The full row values are kept on the entry; FromReader does not set them.
        k.m_ObjectData = dr.ItemArray
        k.Desc = dr("DESCRIPTION").ToString()
        k.Comment = dr("COMMENT").ToString()
        k.SerialNr = dr("SERIALNR").ToString()
        k.SerialNr2 = dr("SERIALNR2").ToString()
        ' A non-numeric or null AMOUNT becomes 0.
        k.Amount = If(IsNumeric(dr("AMOUNT").ToString), dr("AMOUNT").ToString, 0)
        ' A null SORT_TYPE leaves SortType unset.
        If Not IsDBNull(dr("SORT_TYPE")) Then
            k.SortType = CType(CUInt(dr("SORT_TYPE")), PIDXEntrySortTypeEnum)
        End If
        k.SortExpression = dr("SORT_EXPRESSION").ToString()
        k.SortValue = dr("SORT_VALUE").ToString()
        k.OriginalHID = dr("ORIG_HID").ToString()
        k.RkvId = dr("RKV_ID").ToString
        ' These columns exist only in some views, so they are read only when present and otherwise
        ' stay Nothing.
        If dr.Table.Columns.Contains("CREATEPARENT_HID") Then
            k.CreateParent_HID = dr("CREATEPARENT_HID").ToString()
        End If
        If dr.Table.Columns.Contains("ASSIGN_UID") Then
            k.AssignUID = dr("ASSIGN_UID").ToString()
        End If
        Return k
    End Function

    ''' <summary>
    ''' Builds a PIDXViewEntry but is typed to return Object.
    ''' </summary>
    Public Shared Overloads Function FromReader(ByVal dr As DbDataReader, ByVal Parent As PIDXEntry) As Object

        ' Column ordinals are stored in PIDXFields from the first reader seen; once the flag is
        ' set they are not read again. The reads below still go by column name.
        If Not OrdinalsInitialzed Then
            OrdinalsInitialzed = True
            PIDXFields.CHILDS_Ord = dr.GetOrdinal("CHILDS")
            PIDXFields.HID_Ord = dr.GetOrdinal("HID")
            PIDXFields.HID_Type_Ord = dr.GetOrdinal("HID_TYPEID")
            PIDXFields.INTEND_Ord = dr.GetOrdinal("INTEND")
            PIDXFields.NAME_Ord = dr.GetOrdinal("NAME")
            PIDXFields.NAMEWE_Ord = dr.GetOrdinal("NAMEWE")
            PIDXFields.TYPEID_Ord = dr.GetOrdinal("TYPE_UID")
            PIDXFields.UID_Ord = dr.GetOrdinal("UID")
            PIDXFields.STATE_Ord = dr.GetOrdinal("STATE")
        End If

        ' Here Name comes from NAME and NameWE from NAMEWE, unlike FromRow, which uses NAME_EXPR
        ' or NAME and fills NameWE from NAME.
        Dim k As New PIDXViewEntry(dr("UID").ToString, _
                               dr("HID"), _
                               dr("HID_TYPEID"), _
                               dr("TYPE_UID"), _
                               dr("NAME"), _
                               dr("NAMEWE").ToString, _
                               dr("CHILDS"), _
                               dr("STATE"), _
                               dr("INTEND"), _
                               Parent)

        k.Desc = dr("DESCRIPTION").ToString()
        k.Comment = dr("COMMENT").ToString()
        k.SerialNr = dr("SERIALNR").ToString()
        k.SerialNr2 = dr("SERIALNR2").ToString()

        k.Amount = If(IsNumeric(dr("AMOUNT").ToString), dr("AMOUNT").ToString, 0)
        If Not IsDBNull(dr("SORT_TYPE")) Then
            k.SortType = CType(CUInt(dr("SORT_TYPE")), PIDXEntrySortTypeEnum)
        End If
        k.SortExpression = dr("SORT_EXPRESSION").ToString()
        k.SortValue = dr("SORT_VALUE").ToString()
        k.OriginalHID = dr("ORIG_HID").ToString()
        k.RkvId = dr("RKV_ID").ToString

        ' A DbDataReader has no column lookup like Columns.Contains, so the optional columns are
        ' found by scanning the field names in upper case.
        For i As Integer = 0 To dr.FieldCount - 1
            Dim COL_NAME = dr.GetName(i).ToUpper
            Select Case COL_NAME
                Case "CREATEPARENT_HID"
                    k.CreateParent_HID = dr("CREATEPARENT_HID").ToString()
                Case "ASSIGN_UID"
                    k.AssignUID = dr("ASSIGN_UID").ToString()
            End Select
        Next

        Return k
    End Function

End Class
