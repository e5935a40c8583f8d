' Defines a Prism event whose payload carries a command name, an app space id and a parameter, all
' read-only. It also carries a CanExecute flag and a reasons list, and any handler holding the
' instance can change both.
Imports System.Collections.Generic
Imports Microsoft.Practices.Prism.Events
Namespace Events
Public Class CanCommandExecuteEvent
    Inherits CompositePresentationEvent(Of CanCommandExecuteEventsArgs)
End Class


Public Class CanCommandExecuteEventsArgs
    Inherits EventArgs
    Private m_AppSpaceId As Guid
    Private m_CmdName As String
    ''' <summary>
    ''' Starts True, so the flag stays True unless some handler sets it to False.
    ''' </summary>
    Private m_CanExecute As Boolean = True
    Private m_Reasons As New List(Of String)
    Private m_param As Object
    Public Sub New(ByVal AppSpaceId As Guid, ByVal CommandName As String, ByVal param As Object)
        Me.m_AppSpaceId = AppSpaceId
        Me.m_CmdName = CommandName
        Me.m_param = param
        Me.m_CanExecute = True
    End Sub

    ReadOnly Property AppSpaceId As Guid
        Get
            Return Me.m_AppSpaceId
        End Get
    End Property

    ReadOnly Property CommandName As String
        Get
            Return Me.m_CmdName
        End Get
    End Property

    ''' <summary>
    ''' Returns the single internal list, not a copy, so items added through it land in this
    ''' instance.
    ''' </summary>
    ReadOnly Property Reasons As List(Of String)
        Get
            Return Me.m_Reasons
        End Get
    End Property

    ReadOnly Property Param As Object
        Get
            Return Me.m_param
        End Get
    End Property

    Public Property CanExecute As Boolean
        Get
            Return Me.m_CanExecute
        End Get
        Set(value As Boolean)
            Me.m_CanExecute = value
        End Set
    End Property
End Class
End Namespace
