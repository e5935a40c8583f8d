' Stand-in for Markup.Core: the host's markup module, which draws symbols from its palettes into
' a markup (a named layer of notes over a drawing). Its palettes, loaded by the host, are the
' lists of PalettsItems; the host's interactive drawing is not rebuilt: DrawItem places the
' symbol at once. A new markup's header and its symbols' layers go into the tables of
' Schema/Markup.sql on the project's default data source.
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument

Namespace Markup.Core

    ''' <summary>
    ''' A symbol of a palette: the block it places, its picture and the palette's drawing.
    ''' </summary>
    Public Class PaletteItem
        Public Property Item As ISHGGroupInstance
        Public Property Thumbnail As System.Drawing.Image
        Public Property XMLDoc As XMLDoc
    End Class

    Public Class Paletts

        ''' <summary>
        ''' The symbols of each palette, by the palette's name.
        ''' </summary>
        Public ReadOnly Property PalettsItems As New Dictionary(Of String, List(Of PaletteItem))

        ''' <summary>
        ''' Places a new instance of the symbol's block in the drawing of the open markup, in a
        ''' layer of the markup of its own (its MarkupElementId), and hands it to symbolAdded.
        ''' </summary>
        Public Sub DrawItem(ByVal item As PaletteItem, ByVal symbolAdded As Action(Of ISHGBase))
            If Not Markup.Instance.MarkupActive Then Throw New InvalidOperationException("No markup is open.")
            Dim symbol As New ISHGGroupInstance(Guid.NewGuid.ToString, item.Item.BlockName, Nothing)
            Dim layerUid = Guid.NewGuid
            DBLayer.InsertLayer(XMLProject.ActiveProject.DefaultDataSource, layerUid, Markup.Instance.MarkupGUID)
            symbol.MarkupElementId = layerUid.ToString
            Markup.Instance.Document?.GraphDoc?.AddGraphObject(symbol)
            symbolAdded(symbol)
        End Sub

    End Class

    Public Class Markup

        Public Shared ReadOnly Property Instance As New Markup

        Public ReadOnly Property Paletts As New Paletts
        Public ReadOnly Property MarkupActive As Boolean
        Public ReadOnly Property MarkupGUID As Guid

        ''' <summary>
        ''' The drawing that the open markup lies over.
        ''' </summary>
        Friend ReadOnly Property Document As XMLDoc

        ''' <summary>
        ''' Opens a new markup over a drawing and writes its header to the project's default data
        ''' source.
        ''' </summary>
        ''' <param name="owner">The window that owns the markup's tools, if any.</param>
        Public Sub CreateMarkup(ByVal doc As XMLDoc, ByVal description As String, ByVal owner As Object)
            Dim uid = Guid.NewGuid
            DBLayer.InsertHeader(XMLProject.ActiveProject.DefaultDataSource, uid, DwfFileNameFromPath(doc.XMLPath), description)
            Open(uid, doc)
        End Sub

        ''' <summary>
        ''' Opens a stored markup again, over the current drawing.
        ''' </summary>
        Public Sub ReOpenMarkup(ByVal uid As Guid, ByVal owner As Object)
            Open(uid, XMLDoc.CurrentXMLDoc)
        End Sub

        Private Sub Open(ByVal uid As Guid, ByVal doc As XMLDoc)
            _MarkupGUID = uid
            _Document = doc
            _MarkupActive = True
        End Sub

        Public Sub CloseMarkup()
            _MarkupActive = False
            _MarkupGUID = Guid.Empty
            _Document = Nothing
        End Sub

        ''' <summary>
        ''' The name of a drawing's DWF file, e.g. "C:\Plans\EG.xml" gives "EG.dwf".
        ''' </summary>
        Public Shared Function DwfFileNameFromPath(ByVal path As String) As String
            Return IO.Path.GetFileNameWithoutExtension(path) & ".dwf"
        End Function

    End Class

End Namespace
