' Abstract base for script icon handlers that passes both names to the engine base and makes
' subclasses handle document changes.
Imports ISH.ISH2DEngine.ISHGraphObjects
Public MustInherit Class TorranorScriptIconHandler
    Inherits ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIconHandlerBase

    Public Sub New(name As String, displayName As String)
        MyBase.New(name, displayName)
    End Sub

    Public MustOverride Overloads Sub OnXmlDocChanged(xmlDoc As ISH.XMLStructure.XMLDocument.XMLDoc, ds As ISH.XMLStructure.ISHDataSource, appSpace As ApplicationSpace)
End Class
