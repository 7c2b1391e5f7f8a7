Imports System.Collections.Concurrent

Namespace Messaging
    Public Interface IMessageQueue
        ReadOnly Property MessageQueue As ConcurrentQueue(Of Message)

    End Interface

End Namespace
