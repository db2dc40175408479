' Immutable record of one event raised on a component. It holds the target component's Guid, the
' event name, the sender and parameter strings, and whether the event blocks. All values are set
' once, in the constructor.
Namespace Ui
    Friend Class EventHandlingRequest

        Friend ReadOnly Property ComponentId As Guid = Guid.Empty
        Friend ReadOnly Property EventName As String = String.Empty
        Friend ReadOnly Property EventSender As String = String.Empty
        Friend ReadOnly Property EventParameter As String = String.Empty
        Friend ReadOnly Property IsBlockingEvent As Boolean = False

        Friend Sub New(pComponentId As Guid, pEventName As String, pEventSender As String, pEventParameter As String, pIsBlockingEvent As Boolean)
            ComponentId = pComponentId
            EventName = pEventName
            EventSender = pEventSender
            EventParameter = pEventParameter
            IsBlockingEvent = pIsBlockingEvent
        End Sub

    End Class

End Namespace
