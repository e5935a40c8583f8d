' Defines three Prism events: one for an XML document, one whose payload is only a String, and one
' for a set of selected graph elements. The document and the element list are taken in the
' constructor and handed out unchanged through read-only properties.
Imports ISH.XMLStructure
Imports ISH.ISHCollections

Namespace Events
Public Class XmlDocChangedEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of XmlDocChangedEventArgs)
End Class
Public Class ExtensionPointChangedEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of String)
End Class
Public Class SelectedGraphElementsChangedEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of SelectedGraphElementsChangedEventArgs)
End Class

Public Class SelectedGraphElementsChangedEventArgs
    Private m_Elements As ISHHashArrayList
    Public Sub New(ByVal Elements As ISHHashArrayList)
        Me.m_Elements = Elements
    End Sub

    ReadOnly Property Elements As ISHHashArrayList
        Get
            Return Me.m_Elements
        End Get
    End Property
End Class


Public Class XmlDocChangedEventArgs
    Private m_Doc As ISH.XMLStructure.XMLDocument.XMLDoc
    Public Sub New(ByVal Doc As ISH.XMLStructure.XMLDocument.XMLDoc)
        Me.m_Doc = Doc
    End Sub

    ReadOnly Property XmlDoc As ISH.XMLStructure.XMLDocument.XMLDoc
        Get
            Return Me.m_Doc
        End Get
    End Property
End Class
End Namespace
