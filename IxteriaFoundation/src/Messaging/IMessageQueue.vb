Imports System.Collections.Concurrent

Namespace Messaging
    Public Interface IMessageQueue
        ''' <summary>
        ''' Thread returns its own concurrent queue here, and ThreadPool.SendMessage enqueues and
        ''' drains through this property.
        ''' </summary>
        ReadOnly Property MessageQueue As ConcurrentQueue(Of Message)
        Property ThreadID As Integer
        ReadOnly Property Thread As Ixteria.Foundation.Threading.Thread

    End Interface

End Namespace
