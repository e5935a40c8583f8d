' Stand-in for the host's data source (ISH.XMLStructure.ISHDataSource), its part for the callers that
' run commands on ISHDataSource.Connection themselves: their readers hand on SQLite's values typed by
' the columns' declared SQL Server types, as SQL Server's reader does (a UNIQUEIDENTIFIER as Guid).
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Namespace ISH.XMLStructure

    ''' <summary>The data source's connection: its commands read through an <see cref="ISHDataReader"/>.</summary>
    Public Class ISHConnection
        Inherits SqliteConnection

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Overrides Function CreateCommand() As SqliteCommand
            Return New ISHCommand With {.Connection = Me, .CommandTimeout = DefaultTimeout, .Transaction = Transaction}
        End Function

    End Class

    ''' <summary>
    ''' A command of the data source: before it runs (reader, non-query or scalar), its T-SQL is translated into
    ''' SQLite's, and each parameter that the SQL writes in another spelling than the caller gets its value under
    ''' that spelling too, as SQL Server matches names ignoring case; Guid and Decimal values take SQLite's form.
    ''' </summary>
    Public Class ISHCommand
        Inherits SqliteCommand

        Private m_Translated As String
        Private m_TypesOf As String
        ''' <summary>The types of the values that the caller gave as Guid or Decimal, which go to SQLite as text and Double.</summary>
        Private ReadOnly m_GivenTypes As New Dictionary(Of String, Type)
        Private ReadOnly m_Spellings As New List(Of SqliteParameter)

        ''' <summary>The SQL Server types of the result columns that SQLite declares none for (an expression under an alias), by name.</summary>
        Friend Property DeclaredTypes As New Dictionary(Of String, String)

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return New ISHDataReader(ExecuteReader(behavior), DeclaredTypes)
        End Function

        Public Overrides Function ExecuteReader(behavior As CommandBehavior) As SqliteDataReader
            If CommandText <> m_Translated Then
                m_Translated = ISHDataSource.ToSqliteDialect(CommandText, Connection)
                CommandText = m_Translated
            End If
            For Each p In m_Spellings
                Parameters.Remove(p)
            Next
            m_Spellings.Clear()
            For Each p As SqliteParameter In Parameters
                If TypeOf p.Value Is Guid OrElse TypeOf p.Value Is Decimal Then m_GivenTypes(p.ParameterName) = p.Value.GetType
                p.Value = ISHDataSource.ToSqlite(p.Value)
            Next
            For Each name In TSqlDialect.ParameterNames(CommandText).Where(Function(n) Not Parameters.Contains(n) AndAlso Not Parameters.Contains(n.Substring(1))).ToList
                Dim given = Parameters.Cast(Of SqliteParameter).FirstOrDefault(Function(p) String.Equals(p.ParameterName.TrimStart("@"c, ":"c, "$"c), name.Substring(1), StringComparison.OrdinalIgnoreCase))
                If given IsNot Nothing Then m_Spellings.Add(Parameters.AddWithValue(name, given.Value))
            Next
            If m_TypesOf IsNot m_Translated Then
                DeclaredTypes = TSqlDialect.ColumnTypes(m_Translated, AddressOf ParameterType, AddressOf QueryColumnType)
                ' A view's expression columns have no declared type in SQLite: the view's own text gives it, as SQL Server's view has one.
                For Each view In ViewsRead(m_Translated)
                    For Each column In TSqlDialect.ColumnTypes(view, AddressOf ParameterType, AddressOf QueryColumnType).Where(Function(c) Not DeclaredTypes.ContainsKey(c.Key))
                        DeclaredTypes.Add(column.Key, column.Value)
                    Next
                Next
                m_TypesOf = m_Translated
            End If
            Return MyBase.ExecuteReader(behavior)
        End Function

        ''' <summary>The SQL Server type of a parameter's value (an Integer is int ...), Nothing for NULL or a type without one.</summary>
        Private Function ParameterType(name As String) As String
            Dim given = Parameters.Cast(Of SqliteParameter).FirstOrDefault(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), name.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
            If given Is Nothing OrElse given.Value Is Nothing OrElse IsDBNull(given.Value) Then Return Nothing
            Dim valueType As Type = Nothing
            If Not m_GivenTypes.TryGetValue(given.ParameterName, valueType) Then valueType = given.Value.GetType
            If valueType Is GetType(Guid) Then Return "uniqueidentifier"
            Select Case Type.GetTypeCode(valueType)
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Byte : Return "int"
                Case TypeCode.Int64 : Return "bigint"
                Case TypeCode.Double, TypeCode.Single : Return "float"
                Case TypeCode.Decimal : Return "decimal"
                Case TypeCode.Boolean : Return "bit"
                Case TypeCode.DateTime : Return "datetime"
                Case TypeCode.String : Return "nvarchar"
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>The text of each view of the attached databases that the statement names.</summary>
        Private Function ViewsRead(sql As String) As List(Of String)
            Dim views As New List(Of String)
            If Not Text.RegularExpressions.Regex.IsMatch(sql, "\bSELECT\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return views
            For Each schema In {"main"}.Concat(ISHDataSource.Schemas)
                Using cmd As New SqliteCommand("SELECT name, sql FROM [" & schema & "].sqlite_master WHERE type = 'view'", Connection, Transaction), reader = cmd.ExecuteReader()
                    Do While reader.Read()
                        If Text.RegularExpressions.Regex.IsMatch(sql, "(?<![\w@])\[?" & Text.RegularExpressions.Regex.Escape(reader.GetString(0)) & "\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then views.Add(reader.GetString(1))
                    Loop
                End Using
            Next
            Return views
        End Function

        ''' <summary>The declared type of the one column that a query of this command's tables gives, Nothing where SQLite has none.</summary>
        Private Function QueryColumnType(query As String) As String
            Try
                Using cmd As New SqliteCommand(query, Connection, Transaction)
                    For Each p As SqliteParameter In Parameters
                        cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                    Next
                    Using reader = cmd.ExecuteReader()
                        Dim declared = reader.GetDataTypeName(0)
                        Return If({"INTEGER", "REAL", "TEXT", "BLOB"}.Contains(declared.ToUpperInvariant), Nothing, declared)
                    End Using
                End Using
            Catch ex As SqliteException
                Return Nothing
            Catch ex As InvalidOperationException
                Return Nothing
            End Try
        End Function

    End Class

    ''' <summary>SQLite's reader, its values converted to the .NET type of each column's declared type.</summary>
    Public Class ISHDataReader
        Inherits DbDataReader

        Private ReadOnly m_Reader As SqliteDataReader
        Private ReadOnly m_DeclaredTypes As Dictionary(Of String, String)

        Public Sub New(reader As SqliteDataReader, declaredTypes As Dictionary(Of String, String))
            m_Reader = reader
            m_DeclaredTypes = declaredTypes
        End Sub

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return ISHDataSource.ToColumnType(m_Reader.GetValue(ordinal), GetFieldType(ordinal))
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Dim type = ISHDataSource.ColumnType(ISHDataSource.DeclaredType(m_Reader, ordinal, m_DeclaredTypes), Nothing)
            Return If(type Is GetType(Object), m_Reader.GetFieldType(ordinal), type)
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Dim count = Math.Min(values.Length, FieldCount)
            For i = 0 To count - 1
                values(i) = GetValue(i)
            Next
            Return count
        End Function

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return CType(GetValue(ordinal), Guid)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return CDate(GetValue(ordinal))
        End Function

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return m_Reader.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return m_Reader.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return m_Reader.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return m_Reader.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return m_Reader.RecordsAffected
            End Get
        End Property

        Public Overrides Sub Close()
            m_Reader.Close()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then m_Reader.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Function Read() As Boolean
            Return m_Reader.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return m_Reader.NextResult()
        End Function

        Public Overrides Function GetName(ordinal As Integer) As String
            Return m_Reader.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(name As String) As Integer
            Return m_Reader.GetOrdinal(name)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            ' Gives SQLite's declared type text as written in the table, or only a storage class
            ' such as INTEGER for an expression, and ignores the DeclaredTypes that GetFieldType
            ' uses; SQL Server's reader reports the column's SQL Server type name instead.
            Return m_Reader.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetSchemaTable() As DataTable
            ' The schema table is SQLite's own, so its DataType column follows SQLite's field
            ' types rather than the converted types that GetFieldType gives; SQL Server's reader
            ' reports the .NET type of each column's SQL Server type there, for example Guid for a
            ' UNIQUEIDENTIFIER.
            Return m_Reader.GetSchemaTable()
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return m_Reader.IsDBNull(ordinal)
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return m_Reader.GetBoolean(ordinal)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return m_Reader.GetByte(ordinal)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return m_Reader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return m_Reader.GetChar(ordinal)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return m_Reader.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return m_Reader.GetDecimal(ordinal)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return m_Reader.GetDouble(ordinal)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return m_Reader.GetFloat(ordinal)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return m_Reader.GetInt16(ordinal)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return m_Reader.GetInt32(ordinal)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return m_Reader.GetInt64(ordinal)
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return m_Reader.GetString(ordinal)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me, False)
        End Function

    End Class

End Namespace
