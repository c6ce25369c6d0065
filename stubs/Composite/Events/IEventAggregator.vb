' Stands in for Prism 2's event aggregator contracts (Microsoft.Practices.Composite.Events):
' IEventAggregator and EventBase, with the members the screens call.

Namespace Microsoft.Practices.Composite.Events

    ''' <summary>
    ''' Hands out one shared event object per event type.
    ''' </summary>
    Public Interface IEventAggregator
        Function GetEvent(Of TEventType As {EventBase, New})() As TEventType
    End Interface

    ''' <summary>
    ''' Base of every event the aggregator hands out.
    ''' </summary>
    Public MustInherit Class EventBase
    End Class

End Namespace
