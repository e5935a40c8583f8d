' Stand-in for Prism 4 (Microsoft.Practices.Prism.Events): not the real library, only what TORRANOR's files call.
Imports System.Reflection

Namespace Global.Microsoft.Practices.Prism.Events

    ''' <summary>
    ''' Hands out one instance per event type, so publishers and subscribers that ask for the same
    ''' type meet on the same event.
    ''' </summary>
    Public Interface IEventAggregator
        Function GetEvent(Of TEventType As New)() As TEventType
    End Interface

    Public Class EventAggregator
        Implements IEventAggregator

        Private ReadOnly m_Events As New Dictionary(Of Type, Object)

        Public Function GetEvent(Of TEventType As New)() As TEventType Implements IEventAggregator.GetEvent
            SyncLock m_Events
                Dim existing As Object = Nothing
                If Not m_Events.TryGetValue(GetType(TEventType), existing) Then
                    existing = New TEventType()
                    m_Events.Add(GetType(TEventType), existing)
                End If
                Return DirectCast(existing, TEventType)
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Names one subscription, so that it can be taken back with Unsubscribe.
    ''' </summary>
    Public NotInheritable Class SubscriptionToken
    End Class

    ''' <summary>
    ''' An event with a payload of type TPayload. Publish calls every subscriber on the publisher's
    ''' thread, in the order of subscription. A subscriber whose reference is not kept alive is held
    ''' weakly: once its object is collected, it is dropped.
    ''' </summary>
    Public Class CompositePresentationEvent(Of TPayload)

        Private ReadOnly m_Subscriptions As New List(Of Subscription)

        Public Function Subscribe(action As Action(Of TPayload)) As SubscriptionToken
            Return Subscribe(action, False)
        End Function

        Public Function Subscribe(action As Action(Of TPayload), keepSubscriberReferenceAlive As Boolean) As SubscriptionToken
            If action Is Nothing Then Throw New ArgumentNullException("action")
            Dim item As New Subscription(action, keepSubscriberReferenceAlive)
            SyncLock m_Subscriptions
                m_Subscriptions.Add(item)
            End SyncLock
            Return item.Token
        End Function

        Public Sub Unsubscribe(token As SubscriptionToken)
            SyncLock m_Subscriptions
                m_Subscriptions.RemoveAll(Function(s) s.Token Is token)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Takes back every subscription of the same method on the same object.
        ''' </summary>
        Public Sub Unsubscribe(subscriber As Action(Of TPayload))
            SyncLock m_Subscriptions
                m_Subscriptions.RemoveAll(Function(s) s.IsFor(subscriber))
            End SyncLock
        End Sub

        Public Function Contains(subscriber As Action(Of TPayload)) As Boolean
            SyncLock m_Subscriptions
                Return m_Subscriptions.Exists(Function(s) s.IsFor(subscriber))
            End SyncLock
        End Function

        Public Sub Publish(payload As TPayload)
            Dim actions As New List(Of Action(Of TPayload))
            SyncLock m_Subscriptions
                For Each item As Subscription In m_Subscriptions.ToArray()
                    Dim action As Action(Of TPayload) = item.GetAction()
                    If action Is Nothing Then
                        m_Subscriptions.Remove(item)
                    Else
                        actions.Add(action)
                    End If
                Next
            End SyncLock
            For Each action As Action(Of TPayload) In actions
                action(payload)
            Next
        End Sub

        Private NotInheritable Class Subscription
            Public ReadOnly Token As New SubscriptionToken
            Private ReadOnly m_Action As Action(Of TPayload)
            Private ReadOnly m_Target As WeakReference
            Private ReadOnly m_Method As MethodInfo

            Public Sub New(action As Action(Of TPayload), keepAlive As Boolean)
                If keepAlive OrElse action.Target Is Nothing Then
                    m_Action = action
                Else
                    m_Target = New WeakReference(action.Target)
                    m_Method = action.Method
                End If
            End Sub

            ''' <summary>
            ''' Nothing once a weakly held subscriber is gone.
            ''' </summary>
            Public Function GetAction() As Action(Of TPayload)
                If m_Action IsNot Nothing Then Return m_Action
                Dim target As Object = m_Target.Target
                If target Is Nothing Then Return Nothing
                Return DirectCast([Delegate].CreateDelegate(GetType(Action(Of TPayload)), target, m_Method), Action(Of TPayload))
            End Function

            Public Function IsFor(subscriber As Action(Of TPayload)) As Boolean
                Dim action As Action(Of TPayload) = GetAction()
                Return action IsNot Nothing AndAlso action.Method.Equals(subscriber.Method) AndAlso Object.Equals(action.Target, subscriber.Target)
            End Function
        End Class

    End Class

End Namespace
