' Stands in for Prism 2's EventAggregator (Microsoft.Practices.Composite.Presentation.Events):
' one event object per event type, created on first request.

Imports System.Collections.Generic
Imports Microsoft.Practices.Composite.Events

Namespace Microsoft.Practices.Composite.Presentation.Events

    ''' <summary>
    ''' Keeps one instance of each event type; thread-safe.
    ''' </summary>
    Public Class EventAggregator
        Implements IEventAggregator

        Private ReadOnly m_Events As New Dictionary(Of Type, EventBase)

        Public Function GetEvent(Of TEventType As {EventBase, New})() As TEventType Implements IEventAggregator.GetEvent
            SyncLock Me.m_Events
                Dim existing As EventBase = Nothing
                If Not Me.m_Events.TryGetValue(GetType(TEventType), existing) Then
                    existing = New TEventType()
                    Me.m_Events.Add(GetType(TEventType), existing)
                End If
                Return DirectCast(existing, TEventType)
            End SyncLock
        End Function

    End Class

End Namespace
