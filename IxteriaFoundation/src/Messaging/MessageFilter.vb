Namespace Messaging
    ''' <summary>
    ''' Takes the messages that ThreadPool.SendMessage delivers, when its MessageType is let through
    ''' by ThreadPool.FilterFlag. Registered in ThreadPool.Filters.
    ''' </summary>
    Public MustInherit Class MessageFilter
        Public Property MessageType As MessageType

        Public MustOverride Function WndProc(ByRef m As Message) As Boolean
    End Class

    <Flags>
    Public Enum MessageFilterFlag As UInteger
        KeyMessage = 1
        MouseMessage = 2
        TimerMessage = 4
    End Enum
End Namespace
