Imports Ixteria.Common.Helper
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Foundation.Threading
Imports MS.Internal.Threading

Public Class MessagingTests

    ''' <summary>
    ''' Each of the eight key and mouse types must count as input, and WM_TIMER must not; passing
    ''' t.ToString() as the message names the type that failed.
    ''' </summary>
    <Fact>
    Public Sub Message_IsInputMessageForTheInputTypes()
        For Each t In {MessageType.KeyDown, MessageType.KeyUp, MessageType.MouseMove, MessageType.MouseLeftDown,
                       MessageType.MouseLeftUp, MessageType.MouseRightDown, MessageType.MouseRightUp, MessageType.MouseWheel}
            Assert.True(Message.Create(Nothing, t).IsInputMessage, t.ToString())
        Next
        Assert.False(Message.Create(Nothing, MessageType.WM_TIMER).IsInputMessage)
    End Sub

    <Fact>
    Public Sub ThreadPool_DeliversToTheTargetThreadQueue()
        Dim tid As Integer, status As UInteger
        Dim ranged As Message = Nothing, peeked As Message = Nothing, got As Message = Nothing, rest As Boolean
        ' The test thread waits on this until the target has stored its ThreadID, because every
        ' send, post and peek below is addressed by tid.
        Dim ready As New System.Threading.ManualResetEventSlim()
        Dim target As New System.Threading.Thread(
            Sub()
                tid = Ixteria.Foundation.Threading.Thread.CurrentThread.ThreadID
                ready.Set()
                ' Waits for the posted WM_USER while the WM_TIMER sent before it stays queued.
                ThreadPool.GetMessage(ranged, tid, MessageType.WM_USER, MessageType.WM_USER)
                ' Once the WM_USER is taken, only the WM_TIMER sent earlier is left, so the status
                ' under QS_ALLINPUT is expected to be QS_TIMER alone.
                status = ThreadPool.GetQueueStatus(QS_ALLINPUT)
                ' Peeking with False leaves the message queued: the next GetMessage returns the
                ' very same object, as the Assert.Same below checks.
                ThreadPool.PeekMessage(peeked, tid, False)
                ThreadPool.GetMessage(got, tid)
                ' A removing peek on the now empty queue returns False.
                rest = ThreadPool.PeekMessage(New Message(), tid, True)
            End Sub)
        ' As a background thread, a target that never returns cannot keep the process alive, and
        ' Join(5000) bounds the wait.
        target.IsBackground = True
        target.Start()
        ready.Wait()

        ' No filter takes it, so SendMessage reports it unhandled and leaves it queued.
        Assert.False(ThreadPool.SendMessage(tid, Message.Create(Nothing, MessageType.WM_TIMER, Nothing, 7)))
        ' Posted after the send, this WM_USER sits behind the WM_TIMER, yet the ranged GetMessage
        ' still takes it first.
        Assert.True(ThreadPool.PostMessage(tid, Message.Create(Nothing, MessageType.WM_USER)))
        Assert.True(target.Join(5000))

        Assert.Equal(MessageType.WM_USER, ranged.Message)
        Assert.Equal(CUInt(QS_TIMER), status)
        Assert.Equal(MessageType.WM_TIMER, peeked.Message)
        Assert.Same(peeked, got)
        ' The fourth argument of Message.Create comes back as WParam.
        Assert.Equal(7, got.WParam)
        Assert.False(rest)
    End Sub

    ''' <summary>
    ''' Records every message handed to WndProc and returns True, which SendMessage reports as
    ''' handled.
    ''' </summary>
    Private Class TimerFilter
        Inherits MessageFilter
        Public Received As New List(Of Message)
        Public Overrides Function WndProc(ByRef m As Message) As Boolean
            Received.Add(m)
            Return True
        End Function
    End Class

    <Fact>
    Public Sub SendMessage_HandsTheQueueToFiltersTheFlagLetsThrough()
        Dim tid = Ixteria.Foundation.Threading.Thread.CurrentThread.ThreadID
        ' Both filters take WM_TIMER, so a message that reaches the filters is seen by both of
        ' them.
        Dim filter As New TimerFilter With {.MessageType = MessageType.WM_TIMER}
        Dim second As New TimerFilter With {.MessageType = MessageType.WM_TIMER}
        ThreadPool.Filters.Add(filter)
        ThreadPool.Filters.Add(second)
        Try
            ' With only KeyMessage let through, no filter sees the timer message, so SendMessage
            ' returns False and m stays queued.
            ThreadPool.FilterFlag = MessageFilterFlag.KeyMessage
            Dim m = Message.Create(Nothing, MessageType.WM_TIMER)
            Assert.False(ThreadPool.SendMessage(tid, m))
            Assert.Empty(filter.Received)

            ThreadPool.FilterFlag = MessageFilterFlag.TimerMessage
            ' Now both the queued m and the new message go to the filters, m first, so each filter
            ' receives two; the second filter gets them too although the first returned True.
            Assert.True(ThreadPool.SendMessage(tid, Message.Create(Nothing, MessageType.WM_TIMER)))
            Assert.Equal(2, filter.Received.Count)
            Assert.Same(m, filter.Received(0))
            Assert.Equal(filter.Received, second.Received)
            ' Both messages were handed on, so nothing is left in the queue.
            Assert.False(ThreadPool.PeekMessage(New Message(), tid, False))
        Finally
            ' Filters and FilterFlag are shared ThreadPool state, so they are restored even when
            ' an assertion fails, leaving Key, Mouse and Timer let through for later tests.
            ThreadPool.Filters.Remove(filter)
            ThreadPool.Filters.Remove(second)
            ThreadPool.FilterFlag = MessageFilterFlag.KeyMessage Or MessageFilterFlag.MouseMessage Or MessageFilterFlag.TimerMessage
        End Try
    End Sub

    <Fact>
    Public Sub Thread_StartHandsItsStateToTheStartMethod()
        Dim seen As Object = Nothing
        Dim t As New Ixteria.Foundation.Threading.Thread(Sub(o) seen = o, Nothing)
        t.Start("state")
        ' The wait is bounded to five seconds, so a start method that never runs fails the
        ' assertion instead of hanging.
        t.Task.Wait(5000)
        Assert.Equal("state", seen)
    End Sub

    <Fact>
    Public Sub Timer_CallsBackAfterItsDueTime_ThenEveryPeriod_UntilDisposed()
        Dim states As New Concurrent.ConcurrentQueue(Of Object)
        ' With a 50 ms due time and a 50 ms period, 600 ms allows at most 12 calls; the lower
        ' bound of 5 leaves room for slow scheduling.
        Dim timer As New Ixteria.Foundation.Threading.Timer(Sub(state) states.Enqueue(state), "st", TimeSpan.FromMilliseconds(50), TimeSpan.FromMilliseconds(50))
        Global.System.Threading.Thread.Sleep(600)
        timer.Dispose()
        Assert.InRange(states.Count, 5, 12)
        Assert.All(states, Sub(state) Assert.Equal("st", state))

        ' Over 200 ms after Dispose, four periods long, no further call may arrive.
        Dim stoppedAt = states.Count
        Global.System.Threading.Thread.Sleep(200)
        Assert.Equal(stoppedAt, states.Count)
    End Sub

    <Fact>
    Public Sub Win32Timer_FireTickRaisesTickAndCallsTheCallback()
        Dim calls As New List(Of String)
        Dim timer As New Win32Timer(3, 1, 100, Sub(s, e) calls.Add("callback " & CType(e, EventArgs(Of TimeSpan)).Value.TotalMilliseconds))
        AddHandler timer.Tick, Sub(s, e) calls.Add("tick " & CType(e, EventArgs(Of TimeSpan)).Value.TotalMilliseconds)
        ' FireTick raises Tick before it calls the constructor's callback, and both receive the
        ' elapsed TimeSpan in EventArgs(Of TimeSpan), so 200 ms reads as "200".
        timer.FireTick(TimeSpan.FromMilliseconds(200))
        Assert.Equal({"tick 200", "callback 200"}, calls)
    End Sub

End Class
