Imports Ixteria.Common.Helper
Imports Ixteria.Foundation.Messaging

Namespace Threading
    ''' <summary>
    ''' Marks a member as part of the named binary layer, e.g. "SYSTEM".
    ''' </summary>
    <AttributeUsage(AttributeTargets.All)>
    Public NotInheritable Class BinaryTypeAttribute
        Inherits Attribute
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Partial Public NotInheritable Class ThreadPool

        ''' <summary>
        ''' Filters that SendMessage hands a thread's queue to, as long as FilterFlag lets their
        ''' MessageType through.
        ''' </summary>
        Public Shared ReadOnly Property Filters As New List(Of MessageFilter)

        Public Shared Property FilterFlag As MessageFilterFlag = MessageFilterFlag.KeyMessage Or MessageFilterFlag.MouseMessage Or MessageFilterFlag.TimerMessage

        Public Shared Function GetFilters(predicate As Func(Of MessageFilter, Boolean)) As IEnumerable(Of MessageFilter)
            SyncLock Filters
                Return Filters.Where(predicate).ToList()
            End SyncLock
        End Function

        ''' <summary>
        ''' Waits until the queue of thread tid holds a message, then removes it into m.
        ''' </summary>
        Public Shared Function GetMessage(ByRef m As Message, tid As Integer) As Boolean
            Do Until PeekMessage(m, tid, True)
                System.Threading.Thread.Sleep(1)
            Loop
            Return True
        End Function

        ''' <summary>
        ''' Waits until the queue of thread tid holds a message from "from" to "to" inclusive, then
        ''' removes it into m.
        ''' </summary>
        Public Shared Function GetMessage(ByRef m As Message, tid As Integer, from As MessageType, [to] As MessageType) As Boolean
            Do Until PeekMessage(m, tid, from, [to], True)
                System.Threading.Thread.Sleep(1)
            Loop
            Return True
        End Function

        ''' <summary>
        ''' Returns False at once when the queue of thread tid is empty; else m is its first message,
        ''' taken off the queue when removeMessage is True.
        ''' </summary>
        Public Shared Function PeekMessage(ByRef m As Message, tid As Integer, removeMessage As Boolean) As Boolean
            Dim q = DirectCast(FromThread(tid), IMessageQueue).MessageQueue
            SyncLock q
                Return If(removeMessage, q.TryDequeue(m), q.TryPeek(m))
            End SyncLock
        End Function

        ''' <summary>
        ''' As PeekMessage, for the first message from "from" to "to" inclusive; the others stay queued.
        ''' </summary>
        Public Shared Function PeekMessage(ByRef m As Message, tid As Integer, from As MessageType, [to] As MessageType, removeMessage As Boolean) As Boolean
            Dim q = DirectCast(FromThread(tid), IMessageQueue).MessageQueue
            SyncLock q
                Dim found = q.FirstOrDefault(Function(item) item.Message >= from AndAlso item.Message <= [to])
                If found Is Nothing Then Return False
                m = found
                If removeMessage Then
                    ' A ConcurrentQueue only dequeues at its head: the queue is cycled once, leaving
                    ' the found message out.
                    Dim taken As Boolean = False
                    For i = 1 To q.Count
                        Dim item As Message = Nothing
                        q.TryDequeue(item)
                        If Not taken AndAlso item Is found Then taken = True Else q.Enqueue(item)
                    Next
                End If
                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' QS_* bits for the kinds of message queued on the calling thread, masked by flag.
        ''' </summary>
        Public Shared Function GetQueueStatus(flag As UInt32) As UInt32
            Dim status As UInt32 = 0
            For Each item In DirectCast(Thread.CurrentThread, IMessageQueue).MessageQueue
                Select Case item.Message
                    Case MessageType.WM_KEYFIRST To MessageType.WM_KEYLAST
                        status = status Or QS_KEY
                    Case MessageType.WM_MOUSEMOVE
                        status = status Or QS_MOUSEMOVE
                    Case MessageType.WM_LBUTTONDOWN To MessageType.WM_MOUSEWHEEL
                        status = status Or QS_MOUSEBUTTON
                    Case MessageType.WM_TIMER
                        status = status Or QS_TIMER
                    Case Else
                        status = status Or QS_POSTMESSAGE
                End Select
            Next
            Return status And flag
        End Function

    End Class
End Namespace
