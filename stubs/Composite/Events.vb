' Stand-in for the Prism 2 composite application library (Microsoft.Practices.Composite): the event aggregator.
Imports System.Threading

Namespace Microsoft.Practices.Composite.Events

    Public Enum ThreadOption
        PublisherThread
        UIThread
        BackgroundThread
    End Enum

    Public Class SubscriptionToken
    End Class

    Public MustInherit Class EventBase
    End Class

    Public Interface IEventAggregator
        Function GetEvent(Of TEventType As {EventBase, New})() As TEventType
    End Interface

    ''' <summary>Hands out one instance of each event type.</summary>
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

End Namespace

Namespace Microsoft.Practices.Composite.Presentation.Events

    ''' <summary>
    ''' An event with a payload of type T. Subscribers are held strongly; a UI-thread subscriber is called on the
    ''' synchronization context that was current when it subscribed.
    ''' </summary>
    Public Class CompositePresentationEvent(Of TPayload)
        Inherits Microsoft.Practices.Composite.Events.EventBase

        Private Class Subscription
            Public Action As Action(Of TPayload)
            Public ThreadOption As Microsoft.Practices.Composite.Events.ThreadOption
            Public Filter As Predicate(Of TPayload)
            Public Context As SynchronizationContext
            Public Token As Microsoft.Practices.Composite.Events.SubscriptionToken
        End Class

        Private ReadOnly _subscriptions As New List(Of Subscription)

        Public Function Subscribe(action As Action(Of TPayload)) As Microsoft.Practices.Composite.Events.SubscriptionToken
            Return Subscribe(action, Microsoft.Practices.Composite.Events.ThreadOption.PublisherThread, False, Nothing)
        End Function

        ''' <summary>
        ''' keepSubscriberReferenceAlive is ignored here, unlike Prism, where False holds the
        ''' subscriber only by a weak reference so it can be collected.
        ''' </summary>
        Public Function Subscribe(action As Action(Of TPayload), keepSubscriberReferenceAlive As Boolean) As Microsoft.Practices.Composite.Events.SubscriptionToken
            Return Subscribe(action, Microsoft.Practices.Composite.Events.ThreadOption.PublisherThread, keepSubscriberReferenceAlive, Nothing)
        End Function

        Public Function Subscribe(action As Action(Of TPayload), threadOption As Microsoft.Practices.Composite.Events.ThreadOption) As Microsoft.Practices.Composite.Events.SubscriptionToken
            Return Subscribe(action, threadOption, False, Nothing)
        End Function

        Public Function Subscribe(action As Action(Of TPayload), threadOption As Microsoft.Practices.Composite.Events.ThreadOption, keepSubscriberReferenceAlive As Boolean, Optional filter As Predicate(Of TPayload) = Nothing) As Microsoft.Practices.Composite.Events.SubscriptionToken
            If action Is Nothing Then Throw New ArgumentNullException(NameOf(action))
            Dim subscription As New Subscription With {.Action = action, .ThreadOption = threadOption, .Filter = filter,
                .Context = SynchronizationContext.Current, .Token = New Microsoft.Practices.Composite.Events.SubscriptionToken()}
            SyncLock _subscriptions
                _subscriptions.Add(subscription)
            End SyncLock
            Return subscription.Token
        End Function

        ''' <summary>
        ''' Every subscription with an equal delegate is removed here, while Prism removes only the
        ''' first match.
        ''' </summary>
        Public Sub Unsubscribe(action As Action(Of TPayload))
            SyncLock _subscriptions
                _subscriptions.RemoveAll(Function(s) s.Action.Equals(action))
            End SyncLock
        End Sub

        Public Sub Unsubscribe(token As Microsoft.Practices.Composite.Events.SubscriptionToken)
            SyncLock _subscriptions
                _subscriptions.RemoveAll(Function(s) s.Token Is token)
            End SyncLock
        End Sub

        Public Function Contains(action As Action(Of TPayload)) As Boolean
            SyncLock _subscriptions
                Return _subscriptions.Exists(Function(s) s.Action.Equals(action))
            End SyncLock
        End Function

        Public Sub Publish(payload As TPayload)
            Dim current As Subscription()
            SyncLock _subscriptions
                current = _subscriptions.ToArray()
            End SyncLock
            For Each subscription In current
                If subscription.Filter IsNot Nothing AndAlso Not subscription.Filter(payload) Then Continue For
                Dim action = subscription.Action
                Select Case subscription.ThreadOption
                    Case Microsoft.Practices.Composite.Events.ThreadOption.UIThread
                        ' A UI-thread subscriber runs inline here when published from its own
                        ' context or when none was captured, unlike Prism, which always queues it
                        ' on the application dispatcher with BeginInvoke.
                        If subscription.Context Is Nothing OrElse subscription.Context Is SynchronizationContext.Current Then
                            action(payload)
                        Else
                            subscription.Context.Post(Sub(state) action(payload), Nothing)
                        End If
                    Case Microsoft.Practices.Composite.Events.ThreadOption.BackgroundThread
                        ThreadPool.QueueUserWorkItem(Sub(state) action(payload))
                    Case Else
                        action(payload)
                End Select
            Next
        End Sub
    End Class

End Namespace
