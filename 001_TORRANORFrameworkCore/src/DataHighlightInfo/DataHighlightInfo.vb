' Holds one data-highlighting entry as plain settable properties; there is no logic beyond the
' defaults the constructor sets.
Namespace DataHighlightInfo

#Region "Datum, Farbe und Flag für Datenhighlighting"


    Public Class DataHighlightInfo

        Public Property Id As Guid
        Public Property IsEnabled As Boolean
        Public Property IsTemporary As Boolean
        Public Property Category As String
        Public Property Name As String
        Public Property ElementHIDs As List(Of String)
        Public Property ElementTypes As List(Of String)


        'Entweder InterfaceDef oder ObjektType
        Public Property AssignType As Guid

        Public Property HighlightType As String
        Public Property TextDepth As Integer

        Public Property TextFilter As String

        Public Property AssignedGroups As String

        Public Property CRUid As Integer
        Public Property CRDat As DateTime
        Public Property CHUid As Integer
        Public Property CHDat As DateTime

        Public Property IsNameEnabled As Boolean
        Public Property IsAssignedGroupsEnabled As Boolean

        ''' <summary>
        ''' A new entry starts enabled and temporary, with empty lists rather than Nothing in
        ''' ElementHIDs and ElementTypes so callers can Add to them at once, and a fresh random Id
        ''' from Guid.NewGuid; every other property keeps the default of its type.
        ''' </summary>
        Public Sub New()
            IsEnabled = True
            IsTemporary = True
            ElementHIDs = New List(Of String)
            ElementTypes = New List(Of String)

            Id = Guid.NewGuid
        End Sub

    End Class

#End Region

End Namespace
