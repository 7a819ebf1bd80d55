''' <summary>Stand-in for the Prism library's event aggregator, written for this module.</summary>
Imports System.Collections.Generic
Imports System.Reflection

Namespace Microsoft.Practices.Prism.Events

    Public Interface IEventAggregator
        Function GetEvent(Of TEventType As {EventBase, New})() As TEventType
    End Interface

    ''' <summary>Hands out one event object per event type, created on first request.</summary>
    Public Class EventAggregator
        Implements IEventAggregator

        Private ReadOnly m_Events As New Dictionary(Of Type, EventBase)

        Public Function GetEvent(Of TEventType As {EventBase, New})() As TEventType Implements IEventAggregator.GetEvent
            SyncLock m_Events
                Dim existing As EventBase = Nothing
                If Not m_Events.TryGetValue(GetType(TEventType), existing) Then
                    existing = New TEventType()
                    m_Events.Add(GetType(TEventType), existing)
                End If
                Return DirectCast(existing, TEventType)
            End SyncLock
        End Function
    End Class

    Public MustInherit Class EventBase
        Public Sub New()
        End Sub
    End Class

    ''' <summary>An event with a payload; subscribers are called in subscription order.</summary>
    Public Class CompositePresentationEvent(Of TPayload)
        Inherits EventBase

        Private ReadOnly m_Subscriptions As New List(Of Subscription)

        Public Sub New()
        End Sub

        ''' <summary>Subscribes through a weak reference to the action's target.</summary>
        Public Sub Subscribe(action As Action(Of TPayload))
            Subscribe(action, False)
        End Sub

        ''' <summary>True holds the action strongly; False holds its target through a weak reference.</summary>
        Public Sub Subscribe(action As Action(Of TPayload), keepSubscriberReferenceAlive As Boolean)
            If action Is Nothing Then Throw New ArgumentNullException(NameOf(action))
            SyncLock m_Subscriptions
                m_Subscriptions.Add(New Subscription(action, keepSubscriberReferenceAlive))
            End SyncLock
        End Sub

        ''' <summary>Calls every live subscriber; subscribers whose target was collected are dropped.</summary>
        Public Sub Publish(payload As TPayload)
            Dim actions As New List(Of Action(Of TPayload))
            SyncLock m_Subscriptions
                For Each subscription As Subscription In m_Subscriptions.ToArray()
                    Dim action As Action(Of TPayload) = subscription.GetAction()
                    If action Is Nothing Then
                        m_Subscriptions.Remove(subscription)
                    Else
                        actions.Add(action)
                    End If
                Next
            End SyncLock
            For Each action As Action(Of TPayload) In actions
                action(payload)
            Next
        End Sub

        ''' <summary>One subscriber, held either strongly or through a weak reference to its target.</summary>
        Private Class Subscription
            Private ReadOnly m_Action As Action(Of TPayload)
            Private ReadOnly m_Target As WeakReference
            Private ReadOnly m_Method As MethodInfo

            Public Sub New(action As Action(Of TPayload), keepAlive As Boolean)
                ' A static method has no target to let go of, so it is held strongly.
                If keepAlive OrElse action.Target Is Nothing Then
                    m_Action = action
                Else
                    m_Target = New WeakReference(action.Target)
                    m_Method = action.Method
                End If
            End Sub

            ''' <summary>The action to call, or Nothing once the target has been collected.</summary>
            Public Function GetAction() As Action(Of TPayload)
                If m_Action IsNot Nothing Then Return m_Action
                Dim target As Object = m_Target.Target
                If target Is Nothing Then Return Nothing
                Return DirectCast([Delegate].CreateDelegate(GetType(Action(Of TPayload)), target, m_Method), Action(Of TPayload))
            End Function
        End Class
    End Class

End Namespace
