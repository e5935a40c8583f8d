' Defines a Prism event whose payload holds a hid. The parameterless constructor leaves HID as
' Nothing, and the other constructor sets it once.
Imports TORRANOR.Framework.Core.Events

Namespace Events
Public Class OpenDrawingRefEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of OpenDrawingRefEventArgs)
End Class

Public Class OpenDrawingRefEventArgs
    Private m_HID As String
    Public Sub New()

    End Sub
    Public Sub New(hid As String)
        Me.m_HID = hid
    End Sub

    Public ReadOnly Property HID As String
        Get
            Return Me.m_HID
        End Get
    End Property
End Class
End Namespace
