''' <summary>
''' Wraps one DataRow and exposes its columns as properties. Setters write straight into the row, so
''' edits become pending changes in its DataTable and are visible to anyone else holding that row.
''' Nullable properties map DBNull to Nothing and back, and the constructor does no null check even
''' though every row-backed property dereferences the row.
''' </summary>
Public Class MTDefinition
    Private m_row As DataRow

    Public ReadOnly Property Row As DataRow
        Get
            Return m_row
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_row("NAME").ToString
        End Get
    End Property

    Public Property Description As String
        Get
            Return m_row("DESCRIPTION").ToString
        End Get
        Set(value As String)
            m_row("DESCRIPTION") = value
        End Set
    End Property

    Public Property Comment As String
        Get
            Return m_row("COMMENT").ToString
        End Get
        Set(value As String)
            m_row("COMMENT") = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike its neighbours, this is an auto-property that is not stored in the row, so setting it
    ''' leaves the DataTable unchanged.
    ''' </summary>
    Public Property GrundlageId As Integer

    Public Property GrundlageName As String
        Get
            Return m_row("MTGrundlage_Name").ToString
        End Get
        Set(value As String)
            m_row("MTGrundlage_Name") = value
        End Set
    End Property

    Public Property GueltVon As Nullable(Of Date)
        Get
            ' A DBNull column yields Nothing, so HasValue is False. Any other value is unboxed to
            ' a Date.
            Return If(IsDBNull(m_row("GUELT_VON")), Nothing, m_row("GUELT_VON"))
        End Get
        Set(value As Nullable(Of Date))
            ' Nothing is written as DBNull.Value, which keeps the column empty rather than storing
            ' a default date.
            m_row("GUELT_VON") = If(value.HasValue, value, DBNull.Value)
        End Set
    End Property

    Public Property GueltBis As Nullable(Of Date)
        Get
            Return If(IsDBNull(m_row("GUELT_BIS")), Nothing, m_row("GUELT_BIS"))
        End Get
        Set(value As Nullable(Of Date))
            m_row("GUELT_BIS") = If(value.HasValue, value, DBNull.Value)
        End Set
    End Property

    Public Property GueltBem As String
        Get
            Return m_row("GUELT_BEM").ToString
        End Get
        Set(value As String)
            m_row("GUELT_BEM") = value
        End Set
    End Property

    Public Property IntervallName As String
        Get
            Return m_row("ITYPE_INTERVALLNAME").ToString
        End Get
        Set(value As String)
            m_row("ITYPE_INTERVALLNAME") = value
        End Set
    End Property

    Public ReadOnly Property AssignUid As Nullable(Of Guid)
        Get
            ' DBNull maps to Nothing, and any other value must be a Guid.
            Return If(IsDBNull(m_row("ASSIGN_UID")), Nothing, m_row("ASSIGN_UID"))
        End Get
    End Property

    Public ReadOnly Property DefUid As Guid
        Get
            Return If(m_row("DEF_UID"), New Guid())
        End Get
    End Property

    Public Sub New(row As DataRow)
        Me.m_row = row
    End Sub
End Class
