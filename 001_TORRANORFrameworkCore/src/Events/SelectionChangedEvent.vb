' Defines two Prism events that share one payload class. The payload holds an XML document and an
' InfrastructureContainer, both fixed at construction, and derives an IFC viewer from the
' document.
Imports ISH.XMLStructure

Namespace Events
Public Class IfcModelChangedEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of IfcModelChangedEventArgs)
End Class

Public Class IfcModelChangingEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of IfcModelChangedEventArgs)
End Class


Public Class IfcModelChangedEventArgs
    Private m_Doc As ISH.XMLStructure.XMLDocument.XMLDoc
    Private m_infrastructureContainer As InfrastructureContainer

    Public Sub New(ByVal Doc As ISH.XMLStructure.XMLDocument.XMLDoc, ByVal infrastructureContainer As InfrastructureContainer)
        Me.m_Doc = Doc
        Me.m_infrastructureContainer = infrastructureContainer
    End Sub
    ReadOnly Property XmlDoc As ISH.XMLStructure.XMLDocument.XMLDoc
        Get
            Return Me.m_Doc
        End Get
    End Property

    ReadOnly Property IfcViewer As ISH.ISH2DEngine.ISHIfc.IIfcViewer
        Get
            ' Yields Nothing, rather than throwing, when the document or its GraphDoc is Nothing.
            Return Me.m_Doc?.GraphDoc?.IfcViewer
        End Get
    End Property

    ReadOnly Property InfrastructureContainer As InfrastructureContainer
        Get
            Return Me.m_infrastructureContainer
        End Get
    End Property
End Class

End Namespace
