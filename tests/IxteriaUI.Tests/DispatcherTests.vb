Imports System.Reflection
Imports Ixteria.Foundation.Messaging
Imports Ixteria.UI.Threading
Imports Xunit

''' <summary>
''' The root frame's dispatcher, pumped by the game window one message a frame.
''' </summary>
Public Class DispatcherTests

    ''' <summary>
    ''' The sample game started as in a process of its own (the dispatcher keeps the first game and
    ''' each thread's dispatcher for the whole process, and the thread's queue is shared), its title
    ''' page shown in the root frame as GameLoop.rb's LoadContent shows it.
    ''' </summary>
    Friend Shared Function StartAlone() As GameRender
        Dim game = SampleGame.Install()
        GetType(Dispatcher).GetField("_game", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        DirectCast(GetType(Dispatcher).GetProperty("Dispachers", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IDictionary).Clear()
        DrainQueue(game)
        Return TitlePage.Show(game)
    End Function

    Private Shared Sub Frames(game As GameRender, count As Integer)
        For i = 1 To count
            game.Frame()
        Next
    End Sub

    <Fact>
    Public Sub BeginInvoke_RunsInPriorityOrder()
        Dim game = StartAlone()
        Dim d = game.RootFrame.Dispatcher
        Dim ran As New List(Of String)
        Dim record As Action(Of String) = AddressOf ran.Add
        d.BeginInvoke(DispatcherPriority.Background, record, "background 1")
        d.BeginInvoke(DispatcherPriority.Background, record, "background 2")
        d.BeginInvoke(DispatcherPriority.Normal, record, "normal")
        d.BeginInvoke(DispatcherPriority.Send, record, "send")
        Dim aborted = d.BeginInvoke(DispatcherPriority.Normal, record, "aborted")
        Assert.True(aborted.Abort())

        Frames(game, 10)
        Assert.Equal({"send", "normal", "background 1", "background 2"}, ran)
    End Sub

    <Fact>
    Public Sub BackgroundWork_WaitsForQueuedInput_ThenRunsOnTheTimer()
        Dim game = StartAlone()
        Dim d = game.RootFrame.Dispatcher
        Dim ran As New List(Of String)
        Dim record As Action(Of String) = AddressOf ran.Add
        d.BeginInvoke(DispatcherPriority.Background, record, "background 1")
        d.BeginInvoke(DispatcherPriority.Background, record, "background 2")
        game.SendMessage(d.ThreadID, Message.Create(Nothing, MessageType.WM_KEYDOWN))

        Frames(game, 2)
        Assert.Empty(ran)
        Frames(game, 10)
        Assert.Equal({"background 1", "background 2"}, ran)
    End Sub

    <Fact>
    Public Sub Invoke_ReturnsTheResult_FromThisThreadAndAnother()
        Dim game = StartAlone()
        Dim d = game.RootFrame.Dispatcher
        Dim ranOn As Integer
        Dim add As New Func(Of Integer, Integer, Integer)(Function(a, b)
                                                              ranOn = Threading.Thread.CurrentThread.ManagedThreadId
                                                              Return a + b
                                                          End Function)
        Assert.Equal(5, d.Invoke(DispatcherPriority.Background, TimeSpan.FromSeconds(1), add, 2, 3))

        ' At Send priority from another thread it still runs on the dispatcher's thread.
        Dim other = Task.Run(Function() d.Invoke(DispatcherPriority.Send, TimeSpan.FromSeconds(10), add, 4, 5))
        For i = 1 To 500
            If other.IsCompleted Then Exit For
            game.Frame()
            Threading.Thread.Sleep(10)
        Next
        Assert.Equal(9, other.Result)
        Assert.Equal(Threading.Thread.CurrentThread.ManagedThreadId, ranOn)
    End Sub

    <Fact>
    Public Sub DispatcherTimer_TicksEveryInterval_UntilStopped()
        Dim game = StartAlone()
        ' Started once the game has run a while, as game code starts it.
        Frames(game, 10)
        Dim timer As New DispatcherTimer(game.RootFrame.Dispatcher) With {.Interval = TimeSpan.FromMilliseconds(200)}
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Dim ticks As New List(Of Long)
        AddHandler timer.Tick, Sub() ticks.Add(clock.ElapsedMilliseconds)
        timer.Start()
        ' Frames about 60 a second for 1.5 s, the first a frame's time after the start: a tick
        ' about every 200 ms.
        Do While clock.ElapsedMilliseconds < 1500
            Threading.Thread.Sleep(15)
            game.Frame()
        Loop
        Assert.InRange(ticks.Count, 5, 8)
        Assert.All(ticks.Zip(ticks.Skip(1), Function(a, b) b - a), Sub(gap) Assert.InRange(gap, 180L, 400L))

        timer.Stop()
        Dim stoppedAt = ticks.Count
        Frames(game, 30)
        Assert.Equal(stoppedAt, ticks.Count)
    End Sub

    <Fact>
    Public Sub ThrowingOperation_GoesToUnhandledException()
        Dim game = StartAlone()
        Dim d = game.RootFrame.Dispatcher
        Dim caught As Exception = Nothing
        AddHandler d.UnhandledException, Sub(sender, e)
                                             caught = e.Exception
                                             e.Handled = True
                                         End Sub
        Dim op = d.BeginInvoke(New Action(Sub() Throw New InvalidOperationException("boom")))
        Frames(game, 3)
        Assert.Equal("boom", Assert.IsType(Of InvalidOperationException)(caught).Message)
        Assert.Equal(DispatcherOperationStatus.Completed, op.Status)
    End Sub

End Class
