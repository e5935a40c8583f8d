' Builds template nodes for the PIDX tree, whose children are read through
' DataTemplates.SelectTemplateElements instead of a database view. LoadChildren refills Children
' from that call, optionally reorders them by the node's SortType, keys each child by HID and then
' syncs m_ChildCount with the result. Every constructor hands its values to the base Newinternal.
Imports ISH.LogHandler
Imports ISH.XMLStructure

Public Class PIDXTemplateEntry
    Inherits PIDXEntry

    Property OriginalHID As String
    Property View_Name As String

    Sub New()
    End Sub

    ''' <summary>
    ''' Copies the base fields of an existing entry and uses its loaded Children.Count as the child
    ''' count; OriginalHID and View_Name are not copied.
    ''' </summary>
    Sub New(entry As PIDXEntry)
        MyBase.Newinternal(entry.GUID, entry.HID, entry.HIDTypeId, entry.TypeId, entry.Name, entry.NameWE, entry.Children.Count, entry.State, entry.Intend, entry.Parent)
    End Sub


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
        MyBase.Newinternal(GUID, HID, HIDTypeId, typeUid, Name, NameWE, ChildCount, State, Intend, Parent)
    End Sub


    Public Overrides Sub LoadChildren(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal force As Boolean)
        Try
            ' With a zero child count and no force nothing is loaded, so force is the only way to
            ' query a node that was empty before.
            If Me.m_ChildCount > 0 OrElse force Then
                If force OrElse Me.Children.Count > 0 Then
                    Me.Children.Clear()
                End If
                Dim tItems = DataTemplates.SelectTemplateElements(ds, Me)
                If SortType IsNot Nothing Then
                    Dim theOrderedEnumerable As IEnumerable(Of PIDXEntry) = Nothing

                    ' SortType is narrowed to Short and matched against the enum; a value matching
                    ' no case leaves the enumerable Nothing before the list is built from it.
                    Select Case CType(SortType, Short)
                        Case PIDXEntrySortTypeEnum.HID
                            theOrderedEnumerable = From tItem In tItems Select tItem Order By tItem.HID.ToString()
                        Case PIDXEntrySortTypeEnum.NAME
                            theOrderedEnumerable = From tItem In tItems Select tItem Order By tItem.Name
                        Case PIDXEntrySortTypeEnum.SQLEXPRESSION
                            theOrderedEnumerable = From tItem In tItems Select tItem Order By tItem.SortValue
                        Case PIDXEntrySortTypeEnum.SORTVALUE
                            Dim MaxSortValLength As Integer
                            MaxSortValLength = (From tItem In tItems Select tItem.SortValue.Length()).Max()
                            ' Left-padding with zeros to the longest SortValue makes numeric
                            ' strings sort by value, for example "9" and "10" become "09" and "10"
                            ' so 9 comes first.
                            theOrderedEnumerable = From tItem In tItems Select tItem Order By tItem.SortValue.PadLeft(MaxSortValLength, "0"c)
                    End Select
                    ' The ordered PIDXEntry sequence is copied into a PIDXTemplateEntry list so
                    ' the loop below can iterate it typed.
                    tItems = New List(Of PIDXTemplateEntry)(theOrderedEnumerable)
                End If
                For Each t As PIDXTemplateEntry In tItems
                    Me.Children.Add(t.HID, t)
                Next
                ' Syncing the count to what was actually loaded means an empty result makes later
                ' unforced calls skip loading.
                Me.m_ChildCount = Me.Children.Count
            End If
        Catch ex As Exception
            ' Failures are shown to the user and not rethrown, so Children may be left cleared or
            ' partly filled.
            ISH.LogHandler.ShowError(GetType(PIDXTemplateEntry), _
                                 "Unterelemente konnten nicht geladen werden!" & ControlChars.NewLine & ex.Message, _
                                 ex)
        End Try
    End Sub

End Class
