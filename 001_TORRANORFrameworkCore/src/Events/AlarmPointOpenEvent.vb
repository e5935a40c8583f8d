' Groups several Prism aggregator events with their payload classes: an alarm point to open, a
' changed element state, a changed IFC selection, an object tree selection and a created
' successor, plus the arguments used for changed representations. A publisher builds a payload and
' subscribers read it. The alarm point arguments have three freely settable text properties. Every
' other payload class defined here is filled through its constructor and exposed read-only.
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core.Events

Namespace Events
Public Class AlarmPointOpenEvent
    Inherits CompositePresentationEvent(Of AlarmPointOpenEventArgs)
End Class

Public Class AlarmPointOpenEventArgs
    Public Property HIDPart As String
    Public Property Dpnr As String
    Public Property AlarmText As String
End Class


Public Class ElementStateChangedEvent
    Inherits CompositePresentationEvent(Of ElementStateChangedEventArgs)
End Class

Public Class ElementStateChangedEventArgs
    Private m_Entry As PIDXEntry
    Private m_State As PIDXEntryState
    Public Sub New(ByVal Entry As PIDXEntry, ByVal State As PIDXEntryState)
        Me.m_Entry = Entry
        Me.m_State = State
    End Sub

    ReadOnly Property State As PIDXEntryState
        Get
            Return Me.m_State
        End Get
    End Property

    ReadOnly Property Entry As PIDXEntry
        Get
            Return Me.m_Entry
        End Get
    End Property
End Class

Public Class IfcSelectionChangedEvent
    Inherits CompositePresentationEvent(Of IfcSelectionChangedEventArgs)
End Class

Public Class IfcSelectionChangedEventArgs
    Private m_Doc As ISH.XMLStructure.XMLDocument.XMLDoc
    Public Sub New(ByVal Doc As ISH.XMLStructure.XMLDocument.XMLDoc)
        Me.m_Doc = Doc
    End Sub
    ReadOnly Property XmlDoc As ISH.XMLStructure.XMLDocument.XMLDoc
        Get
            Return Me.m_Doc
        End Get
    End Property

    ReadOnly Property IfcViewer As ISH.ISH2DEngine.ISHIfc.IIfcViewer
        Get
            ' This null-conditional chain yields Nothing, instead of throwing, when the document
            ' or its GraphDoc is Nothing, so subscribers must check the result.
            Return Me.m_Doc?.GraphDoc?.IfcViewer
        End Get
    End Property
End Class


''' <summary>
''' Publishes a MultiEntryCommandParameter directly as its payload, without an argument class of its
''' own.
''' </summary>
Public Class ObjectTreeSelectionChangedEvent
    Inherits CompositePresentationEvent(Of MultiEntryCommandParameter)
End Class

Public Class RepresentationsChangedEventArgs
    ''' <summary>
    ''' The Guid from the constructor is held boxed in an Object field, so RepresentationId returns
    ''' Object and readers cast it back to Guid.
    ''' </summary>
    Private m_RepresentationId As Object
    Public ReadOnly Property RepresentationId As Object
        Get
            Return m_RepresentationId
        End Get
    End Property

    Public Sub New(representationId As Guid)
        Me.m_RepresentationId = representationId
    End Sub
End Class



Public Class SuccessorCreatedEvent
    Inherits CompositePresentationEvent(Of SuccessorCreatedEventArgs)
End Class

Public Class SuccessorCreatedEventArgs
    Private m_SourceHID As String
    Private m_NewHID As String
    Public Sub New(ByVal SourceHID As String, ByVal NewHID As String)
        Me.m_SourceHID = SourceHID
        Me.m_NewHID = NewHID
    End Sub

    ReadOnly Property SourceHID As String
        Get
            Return Me.m_SourceHID
        End Get
    End Property

    ReadOnly Property NewHID As String
        Get
            Return Me.m_NewHID
        End Get
    End Property
End Class

End Namespace
