' Stand-in for the host's drawing document (ISH.XMLStructure.XMLDocument.XMLDoc): the current drawing, its file,
' its graphic document and themes. It is a plain object; nothing is rendered.
Imports ISH.ISH2DEngine.ISHDocuments

Namespace ISH.XMLStructure.XMLDocument

    Public Class XMLDoc

        Public Shared Property CurrentXMLDoc As XMLDoc
        ''' <summary>The document that holds the project-wide themes.</summary>
        Public Shared Property MainXMLDoc As New XMLDoc("")

        Public Sub New(xmlPath As String)
            Me.XMLPath = xmlPath
            GraphDoc = New ISHGDocument(Me)
        End Sub

        Public Property XMLPath As String
        Public Property DWGPath As String
        Public ReadOnly Property GraphDoc As ISHGDocument
        Public ReadOnly Property Themes As New ISHThemeCollection
        Public ReadOnly Property IsAESuspended As Boolean
            Get
                Return m_AESuspended > 0
            End Get
        End Property

        Private m_AESuspended As Integer

        ''' <summary>Suspends the document's automatic events (redraw, notifications) until ResumeAE.</summary>
        Public Sub SuspendAE()
            m_AESuspended += 1
        End Sub

        Public Sub ResumeAE()
            If m_AESuspended > 0 Then m_AESuspended -= 1
        End Sub

        ''' <summary>The host writes the drawing to its file; the stand-in keeps the document in memory only.</summary>
        Public Sub Save()
        End Sub

    End Class

End Namespace

Namespace ISH.XMLStructure

    ''' <summary>A theme: named fields whose values graph nodes carry.</summary>
    Public Class ISHTheme

        Public Enum ThemeFieldCols
            Name
            DisplayName
            TypeInt
        End Enum

        Public Enum ThemeFieldDataTyp
            VarChar
            Int
            Float
            DateTime
        End Enum

        Public Sub New(themeName As String)
            Me.ThemeName = themeName
            FieldTable.Columns.Add(ThemeFieldCols.Name.ToString, GetType(String))
            FieldTable.Columns.Add(ThemeFieldCols.DisplayName.ToString, GetType(String))
            FieldTable.Columns.Add(ThemeFieldCols.TypeInt.ToString, GetType(Integer))
        End Sub

        Public ReadOnly Property ThemeName As String
        Public ReadOnly Property FieldTable As New DataTable("ThemeFields")

        ''' <summary>The field row of that name, or Nothing.</summary>
        Public Function GetField(name As String) As DataRow
            Return FieldTable.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) String.Equals(r(ThemeFieldCols.Name).ToString, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddField(field As DataRow)
            FieldTable.Rows.Add(field)
        End Sub

    End Class

    ''' <summary>The themes of a document by name; Add takes the theme first, then its name.</summary>
    Public Class ISHThemeCollection
        Inherits Dictionary(Of String, ISHTheme)

        Public Overloads Sub Add(theme As ISHTheme, name As String)
            MyBase.Add(name, theme)
        End Sub
    End Class

    ''' <summary>The data node attached to a graphic object: its theme and the theme's field values.</summary>
    Public Class ISHGraphNode
        Public Property GElement As ISH2DEngine.ISHGraphObjects.ISHGBase
        Public Property ThemeStr As String
        Public ReadOnly Property ThemeFieldValues As New ISHTypeDescriptor

        Public Property ThemeFieldValColl(fieldName As String) As Object
            Get
                Return ThemeFieldValues(fieldName)
            End Get
            Set(value As Object)
                ThemeFieldValues(fieldName) = value
            End Set
        End Property
    End Class

    ''' <summary>What a plug-in offers the host's drawings: data it publishes to or is queried by a document.</summary>
    Public Interface IElementsDataProvider
        ReadOnly Property Name As String
        ReadOnly Property ProvidedName As String
        ReadOnly Property ProvidedName2 As String
        ReadOnly Property ProvidedName3 As String
        ReadOnly Property SupportsPulishAll As Boolean
        ReadOnly Property SupportsPublishDataByDoc As Boolean
        ReadOnly Property SupportsPublishDataByData As Boolean
        ReadOnly Property SupportsQuery As Boolean
        Function PublishAll(doc As XMLDocument.XMLDoc) As Integer
        Function PublishData(doc As XMLDocument.XMLDoc) As Integer
        Function PublishData(data As IList) As Integer
        Function QueryData(doc As XMLDocument.XMLDoc) As Object
    End Interface

    ''' <summary>Named values of an object (its theme fields, its properties in the host's property grid); an unknown name gives Nothing.</summary>
    Public Class ISHTypeDescriptor
        Public ReadOnly Property Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(name As String) As Object
            Get
                Dim value As Object = Nothing
                Values.TryGetValue(name, value)
                Return value
            End Get
            Set(value As Object)
                Values(name) = value
            End Set
        End Property
    End Class

End Namespace
