''' <summary>
''' Holds the display texts for one grouped row: status, type name, definition name and description,
''' and interval name. The constructor sets them once, and the public setters allow later changes.
''' </summary>
Public Class MaintainInstanceGrouped

    Public Property StatusText As String
    Public Property MTTYPE_TYPENAME As String
    Public Property DEF_NAME As String
    Public Property DEF_DESCRIPTION As String
    Public Property ITYP_INTERVALLNAME As String

    Public Sub New(stateText As String,
                   typeName As String,
                   definitionName As String,
                   definitionDescription As String,
                   intvallTypeName As String,
                   detailRows As IEnumerable(Of System.Data.DataRowView))

        Me.StatusText = stateText
        Me.MTTYPE_TYPENAME = typeName
        Me.DEF_NAME = definitionName
        Me.DEF_DESCRIPTION = definitionDescription
        Me.ITYP_INTERVALLNAME = intvallTypeName

    End Sub

End Class
