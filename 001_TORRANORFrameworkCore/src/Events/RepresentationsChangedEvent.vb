' Prism event that delivers a RepresentationsChangedEventArgs payload to its subscribers.
Namespace Events
Public Class RepresentationsChangedEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of RepresentationsChangedEventArgs)
End Class
End Namespace
