Imports System.Runtime.CompilerServices

Imports System.Threading.Tasks
Imports Ixteria.Common.Helper
Imports Ixteria.Foundation.Messaging
Imports System.Collections.Concurrent

Namespace Threading
    Public Delegate Sub SendOrPostCallback(state As Object)
    Public Delegate Sub TimerCallback(state As Object)
    ''' <summary>
    ''' Wraps a Task and registers itself in ThreadPool.ThreadPool under ThreadID, giving that id a
    ''' message queue that ThreadPool.SendMessage fills and drains.
    ''' </summary>
    Public NotInheritable Class Thread
        Implements IMessageQueue

        ''' <summary>
        ''' Task-backed instances use Task.Id, not an operating-system thread id; the id-only
        ''' constructor stores whatever id it is given.
        ''' </summary>
        Public Property ThreadID As Integer Implements IMessageQueue.ThreadID

        Public Property Task As Task

        Private m_parameter As Object

        Private m_threadMessageQueue As New ConcurrentQueue(Of Message)

        Private ReadOnly Property MessageQueue As ConcurrentQueue(Of Message) Implements IMessageQueue.MessageQueue
            Get
                Return m_threadMessageQueue
            End Get
        End Property

        Private ReadOnly Property IMessageQueue_Thread As Thread Implements IMessageQueue.Thread
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Looks up the id from GetCurrentThreadId; an unregistered id gets a new Thread with no
        ''' Task, which registers itself.
        ''' </summary>
        Public Shared ReadOnly Property CurrentThread As Thread
            Get
                Return FromThread(GetCurrentThreadId)
            End Get
        End Property

        Public ReadOnly Property IsCompleted As Boolean
            Get
                Return Task.IsCompleted
            End Get
        End Property

        ''' <summary>
        ''' The task is created here but runs only after Start; TryAdd keeps any entry already under
        ''' the same id.
        ''' </summary>
        Public Sub New(start As Action)
            m_parameter = Nothing
            Task = New Task(start)
            ThreadID = Task.Id
            ThreadPool.ThreadPool.TryAdd(ThreadID, Me)
        End Sub

        Public Sub New(start As Action(Of Object), state As Object)
            m_parameter = Nothing
            m_parameter = state
            ' The lambda reads m_parameter when the task runs, not at construction, so
            ' Start(state) can still replace the argument before the task begins.
            Task = New Task(Sub(s) start(m_parameter), m_parameter)
            ThreadID = Task.Id
            ThreadPool.ThreadPool.TryAdd(ThreadID, Me)
        End Sub

        ''' <summary>
        ''' For a registered id, this object copies that entry's parameter and Task but is not
        ''' stored itself; an unknown id registers it with Task left Nothing.
        ''' </summary>
        Public Sub New(tid As Integer)
            m_parameter = Nothing
            ThreadID = tid
            If ThreadPool.ThreadPool.ContainsKey(tid) Then
                Dim t = ThreadPool.FromThread(tid)
                With Me
                    .m_parameter = t.m_parameter
                    .Task = t.Task
                End With
            Else
                ThreadPool.ThreadPool.TryAdd(ThreadID, Me)
            End If
        End Sub

        ''' <summary>
        ''' A Task can be started only once, so a second Start call throws
        ''' InvalidOperationException.
        ''' </summary>
        Public Sub Start()
            Task.Start()
        End Sub

        Public Sub Start(state As Object)
            ' Only the Action(Of Object) constructor's lambda reads this value; with the plain
            ' Action constructor it has no effect.
            m_parameter = state
            Task.Start()
        End Sub

        Public Shared Function FromThread(tid As Integer) As Thread
            If ThreadPool.ThreadPool.ContainsKey(tid) Then Return ThreadPool.ThreadPool(tid)
            Return New Thread(tid)
        End Function

    End Class

    Partial Public NotInheritable Class ThreadPool
        Friend Shared Property ThreadPool As ConcurrentDictionary(Of Integer, Thread)

        Shared Sub New()
            ThreadPool = New ConcurrentDictionary(Of Integer, Thread)()
        End Sub

        Public Shared Function FromThread(tid As Integer) As Thread
            If ThreadPool.ContainsKey(tid) Then Return ThreadPool(tid)
            ' Only the calling thread's own id gets a new entry; other unknown ids throw, and
            ' SendMessage turns that into a False result.
            If (tid = GetCurrentThreadId) Then Return New Thread(tid)
            Throw New ArgumentNullException("Invalid thread id.")
        End Function

        Public Shared Function PostMessage(tid As Integer, ByVal m As Message) As Boolean
            Try
                ' BeginInvoke runs SendMessage asynchronously and the callback calls EndInvoke,
                ' which discards the send result, so True only means that the call was started.
                Dim send As Func(Of Integer, Message, Boolean) = AddressOf SendMessage
                send.BeginInvoke(tid, m, Sub(ar) Call DirectCast(ar.AsyncState, Func(Of Integer, Message, Boolean)).EndInvoke(ar), send)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function SendMessage(m As Message) As Boolean
            ' Starts as True, so an empty pool returns True; And rather than AndAlso keeps sending
            ' to the remaining threads after one returns False.
            Dim rv As Boolean = True
            For Each entry As KeyValuePair(Of Integer, Thread) In ThreadPool
                rv = rv And SendMessage(entry.Value.ThreadID, m)
            Next
            Return rv
        End Function

        <BinaryType("SYSTEM")>
        Public Shared Function SendMessage(tid As Integer, ByVal m As Message) As Boolean
            ' rv stays False when no filter runs; otherwise it holds the last filter's result for
            ' the last dequeued message.
            Dim th As Thread, rv As Boolean = False
            Try
                th = FromThread(tid)
            Catch ex As Exception
                Return False
            End Try
            DirectCast(th, IMessageQueue).MessageQueue.Enqueue(m)
            ' Keeps a filter when a category set in FilterFlag has a range containing that
            ' filter's MessageType; for example, with KeyMessage set, WM_KEYUP (&H101) lies within
            ' &H100 to &H108 and passes.
            Dim filters = GetFilters(Function(item)
                                                          Dim passes As Boolean = False
                                                          If CheckFlag(FilterFlag, MessageFilterFlag.KeyMessage) Then
                                                              passes = passes Or (item.MessageType >= MessageType.WM_KEYFIRST And item.MessageType <= MessageType.WM_KEYLAST)
                                                          End If
                                                          If CheckFlag(FilterFlag, MessageFilterFlag.MouseMessage) Then
                                                              passes = passes Or (item.MessageType >= MessageType.WM_MOUSEFIRST And item.MessageType <= MessageType.WM_MOUSELAST)
                                                          End If
                                                          If CheckFlag(FilterFlag, MessageFilterFlag.TimerMessage) Then
                                                              passes = passes Or (MessageType.WM_TIMER = item.MessageType)
                                                          End If
                                                          Return passes
                                                      End Function)
            ' Each queued message is handed to every filter in turn.
            While filters.Any() AndAlso Not DirectCast(th, IMessageQueue).MessageQueue.IsEmpty()
                Dim queued As Message
                DirectCast(th, IMessageQueue).MessageQueue.TryDequeue(queued)
                For Each filter As MessageFilter In filters
                    ' Each pass overwrites rv, so only the last filter's return counts; ByRef lets
                    ' a filter replace queued before the next filter sees it.
                    rv = filter.WndProc(queued)
                Next
            End While

            Return rv
        End Function

    End Class

    Public Class Timer
        Inherits MarshalByRefObject
        Implements IDisposable
        Private m_callBack As TimerCallback

        Private m_task As Task

        Private m_state As Object

        Private m_dueTime As TimeSpan

        Private m_period As TimeSpan

        ''' <summary>
        ''' Calls callback(state) once dueTime has passed, then every period, until disposed.
        ''' </summary>
        Public Sub New(callback As TimerCallback, state As Object, dueTime As TimeSpan, period As TimeSpan)
            m_callBack = callback
            m_state = state
            m_dueTime = dueTime
            m_period = period
            ' LongRunning suits a loop that blocks on Delay(...).Wait(). The flag is read at the
            ' top of each pass, so Dispose takes effect once the current delay ends.
            m_task = New Task(Sub()
                                  Task.Delay(m_dueTime).Wait()
                                  Do Until disposedValue
                                      m_callBack(m_state)
                                      Task.Delay(m_period).Wait()
                                  Loop
                              End Sub, TaskCreationOptions.LongRunning)
            m_task.Start()
        End Sub

        Private disposedValue As Boolean  ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
            End If
            ' Setting the flag is the only cleanup; the loop's task is neither cancelled nor
            ' awaited.
            Me.disposedValue = True
        End Sub

#Region "IDisposable Support"
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
