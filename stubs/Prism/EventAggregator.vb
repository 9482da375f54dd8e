' STUB: a small replacement for the event aggregator of Prism 4 (Microsoft.Practices.Prism.Events), which no
' package serves. One shared instance per event type; Publish calls every subscriber on the publisher's thread,
' in the order they subscribed. Subscribers are held by strong references (Prism 4 holds weak ones by default),
' so a subscriber stays alive until it unsubscribes.
Namespace Microsoft.Practices.Prism.Events
    Public Interface IEventAggregator
        Function GetEvent(Of TEventType As {EventBase, New})() As TEventType
    End Interface

    Public Class EventAggregator
        Implements IEventAggregator

        Private ReadOnly _events As New Dictionary(Of Type, EventBase)

        Public Function GetEvent(Of TEventType As {EventBase, New})() As TEventType Implements IEventAggregator.GetEvent
            SyncLock _events
                Dim existing As EventBase = Nothing
                If Not _events.TryGetValue(GetType(TEventType), existing) Then
                    existing = New TEventType()
                    _events.Add(GetType(TEventType), existing)
                End If
                Return DirectCast(existing, TEventType)
            End SyncLock
        End Function
    End Class

    Public MustInherit Class EventBase
    End Class

    Public Class SubscriptionToken
    End Class

    Public Class CompositePresentationEvent(Of TPayload)
        Inherits EventBase

        Private ReadOnly _subscribers As New List(Of Action(Of TPayload))

        Public Function Subscribe(action As Action(Of TPayload)) As SubscriptionToken
            SyncLock _subscribers
                _subscribers.Add(action)
            End SyncLock
            Return New SubscriptionToken()
        End Function

        ''' <summary>
        ''' Removes the first subscription of an equal delegate (same target and method).
        ''' </summary>
        Public Sub Unsubscribe(action As Action(Of TPayload))
            SyncLock _subscribers
                Dim index = _subscribers.FindIndex(Function(s) s.Equals(action))
                If index >= 0 Then _subscribers.RemoveAt(index)
            End SyncLock
        End Sub

        Public Sub Publish(payload As TPayload)
            Dim actions As List(Of Action(Of TPayload))
            SyncLock _subscribers
                actions = _subscribers.ToList()
            End SyncLock
            For Each action In actions
                action(payload)
            Next
        End Sub
    End Class
End Namespace
