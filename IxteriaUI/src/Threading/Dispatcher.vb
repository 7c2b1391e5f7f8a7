' Runs a per-thread dispatcher that queues delegates by priority and runs them when its thread's
' message pump delivers a processing message, and drives DispatcherTimers from a single native
' timer. BeginInvoke puts a DispatcherOperation into a priority queue and sends a _msgProcessQueue
' message. WndProc turns that message, or expiry of native timer 1, into ProcessQueue, which
' dequeues one operation per call and re-requests processing when the top item must wait for
' pending input. Timer changes recompute the earliest due time on the owning thread and arm native
' timer 2, whose expiry promotes due timers. Native timer and message calls go through
' ISafeNativeMethods taken from the game's services, so InitializeNativeLayer must run before any
' of them.
#Region " Imports "

Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports MS.Internal.Threading
Imports Ixteria.Common.Helper.ModuleHelper
Imports Ixteria.Foundation
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Foundation.Threading
Imports Ixteria.Core.Services

#End Region
Namespace Threading

#Region " Event Enums "

    ''' <summary>
    ''' Handler shape for UnhandledException, which CatchException raises with the shared
    ''' _unhandledExceptionEventArgs.
    ''' </summary>
    Public Delegate Sub DispatcherUnhandledExceptionEventHandler(ByVal sender As Object, ByVal e As DispatcherUnhandledExceptionEventArgs)
    ''' <summary>
    ''' Handler shape for UnhandledExceptionFilter, which ExceptionFilter raises before deciding
    ''' whether an exception should be caught.
    ''' </summary>
    Public Delegate Sub DispatcherUnhandledExceptionFilterEventHandler(ByVal sender As Object, ByVal e As DispatcherUnhandledExceptionFilterEventArgs)

#End Region

    Partial Public NotInheritable Class Dispatcher
        Implements IMessageQueue,
                   IMessageFilter


#Region " Events "

        Public Event ShutdownFinished As EventHandler
        Public Event ShutdownStarted As EventHandler
        Public Event UnhandledException As DispatcherUnhandledExceptionEventHandler
        Public Event UnhandledExceptionFilter As DispatcherUnhandledExceptionFilterEventHandler

#End Region


#Region " Properties "

        ''' <summary>
        ''' Shared map from thread id to that thread's dispatcher; CurrentDispatcher, FromThread,
        ''' Create and the game constructor all read or fill it.
        ''' </summary>
        Protected Friend Shared Property Dispachers As ConcurrentDictionary(Of Integer, Dispatcher)

        ''' <summary>
        ''' Id of the owning thread. CheckAccess compares the caller against it, and native messages
        ''' and timers are addressed by it.
        ''' </summary>
        Public Property ThreadID As Integer Implements IMessageQueue.ThreadID

        Protected Friend Property Thread As Thread Implements IMessageQueue.Thread

        ''' <summary>
        ''' Delegates to the queue of the Thread object, so it relies on Thread having been set as
        ''' New(tid) does.
        ''' </summary>
        Protected Friend ReadOnly Property MessageQueue As ConcurrentQueue(Of Message) Implements IMessageQueue.MessageQueue
            Get
                Return CType(Thread, IMessageQueue).MessageQueue
            End Get
        End Property

        ''' <summary>
        ''' VB keeps an event's handlers in a field named after the event plus "Event", which is the
        ''' name passed here.
        ''' </summary>
        Private ReadOnly Property HasUnhandledExceptionHandler() As Boolean
            Get
                Return HasHandler(Me, "UnhandledExceptionEvent")
            End Get
        End Property

        Private ReadOnly Property IsInputPending() As Boolean
            Get
                ' A queued key or mouse message counts as pending input, which holds back
                ' lower-priority work.
                Return SafeNativeMethods.GetQueueStatus(CUInt(Ixteria.Common.Helper.QS_INPUT)) > 0
            End Get
        End Property

        ''' <summary>
        ''' Resolved from the game's services on every access, so it depends on _game having been
        ''' stored by InitializeNativeLayer.
        ''' </summary>
        Friend Shared ReadOnly Property SafeNativeMethods() As ISafeNativeMethods
            Get
                Return CType(_game.Services.GetService(GetType(ISafeNativeMethods)), ISafeNativeMethods)
            End Get
        End Property

#End Region


#Region "Declarations"

        Private _queue As PriorityQueue(Of DispatcherOperation)

        ''' <summary>
        ''' Bumped on every successful timer add or remove.
        ''' </summary>
        Private _timersVersion As Long

        ''' <summary>
        ''' 0 means nothing is posted, 1 means background timer 1 is armed, and 2 means a
        ''' _msgProcessQueue message has been posted.
        ''' </summary>
        Private _postedProcessingType As Integer

        ''' <summary>
        ''' Together with _dueTimeInTicks this caches the earliest due time found by the last timer
        ''' recalculation, so an unchanged due time does not re-arm native timer 2.
        ''' </summary>
        Private _dueTimeFound As Boolean

        Private _dueTimeInTicks As Integer

        Private _isWin32TimerSet As Boolean

        ''' <summary>
        ''' While above zero, WndProc refuses to handle any message.
        ''' </summary>
        Private _disableProcessingCount As Integer

        ''' <summary>
        ''' Guards the timer list, the shutdown flag, the cached due time and the dequeue step in
        ''' ProcessQueue.
        ''' </summary>
        Private _instanceLock As Object

        ''' <summary>
        ''' Once true, adding, removing and recalculating timers all do nothing.
        ''' </summary>
        Private _hasShutdownFinished As Boolean

        Private _exceptionFilterEventArgs As DispatcherUnhandledExceptionFilterEventArgs

        Private _unhandledExceptionEventArgs As DispatcherUnhandledExceptionEventArgs

        Private _timers As List(Of DispatcherTimer)

#End Region


#Region "CurrentDispatcher"

        ''' <summary>
        ''' Returns the registered dispatcher for the calling thread or creates one through
        ''' New(tid), retrying TryAdd until it succeeds. It then reads the entry back, so the caller
        ''' always gets the instance stored in the map.
        ''' </summary>
        Public Shared ReadOnly Property CurrentDispatcher() As Dispatcher
            Get
                Dim tid = GetCurrentThreadId()
                If Dispachers.ContainsKey(tid) Then
                    Return Dispachers(tid)
                End If
                Do
                Loop Until Dispachers.TryAdd(tid, New Dispatcher(tid))
                Return Dispachers(tid)
            End Get
        End Property

        Private Sub New()
            _queue = New PriorityQueue(Of DispatcherOperation)()
            _timers = New List(Of DispatcherTimer)()
            _instanceLock = New Object()
            ThreadID = GetCurrentThreadId()
        End Sub
        ''' <summary>
        ''' Dispatcher for the game's thread: stores the game for native calls on first use and
        ''' registers itself under the current thread id.
        ''' </summary>
        Friend Sub New(ByVal g As Microsoft.Xna.Framework.Game)
            _queue = New PriorityQueue(Of DispatcherOperation)()
            _timers = New List(Of DispatcherTimer)()
            _instanceLock = New Object()
            ThreadID = GetCurrentThreadId()
            Thread = Nothing
            InitializeNativeLayer(g)
            ' Registered as its thread's dispatcher, so Run, CurrentDispatcher and FromThread
            ' (which routes the timer messages) find this one.
            Dispachers.TryAdd(ThreadID, Me)
        End Sub
        ''' <summary>
        ''' Used by CurrentDispatcher; takes its Thread object from ThreadPool by id instead of
        ''' leaving it empty.
        ''' </summary>
        Private Sub New(ByVal tid As Integer)
            _queue = New PriorityQueue(Of DispatcherOperation)()
            _timers = New List(Of DispatcherTimer)()
            _instanceLock = New Object()
            ThreadID = tid
            Thread = ThreadPool.FromThread(tid)
        End Sub

        ''' <summary>
        ''' Builds a dispatcher for the calling thread without registering it, and refuses if the
        ''' map already has one for that thread.
        ''' </summary>
        Friend Shared Function Create() As Dispatcher
            Dim d = New Dispatcher()
            If Dispachers.ContainsKey(d.ThreadID) Then
                Throw New Exception("There has been a dispacher for this thread.")
            End If
            d.Thread = Nothing
            Return d
        End Function

#End Region

        Public Shared Sub Run()
            ' Only arms native timer 2 on the current thread's dispatcher; the pump that delivers
            ' the messages runs elsewhere.
            CurrentDispatcher.PushFrame(New DispatcherFrame())
        End Sub
        Public Shared Function FromThread(ByVal tid As Integer) As Dispatcher
            ' The dictionary indexer throws KeyNotFoundException when no dispatcher is registered
            ' for tid.
            Return Dispachers(tid)
        End Function
        Public Sub VerifyAccess()
            If Not CheckAccess() Then
                Throw New InvalidOperationException("VerifyAccess")
            End If
        End Sub
        Public Function CheckAccess() As Boolean
            Return ThreadID = GetCurrentThreadId()
        End Function
        Public Function Invoke(ByVal priority As DispatcherPriority,
                               ByVal timeout As TimeSpan, ByVal method As [Delegate],
                               ByVal arg As Object, ByVal ParamArray args() As Object) As Object
            ' arg always comes first: arg 5 with args {6, 7} gives {5, 6, 7}, and arg 5 alone
            ' gives {5}.
            Dim parameters As Object() = Nothing
            If (args.Length > 0) Then
                parameters = (New Object() {arg}).Concat(args).ToArray()
            Else
                parameters = New Object() {arg}
            End If

            ' Foreground priorities on the dispatcher's own thread run at once and bypass the queue;
            ' from another thread they are queued and waited for like the others. Inactive items
            ' cannot be waited on.
            If _foregroundPriorityRange.Contains(priority) AndAlso CheckAccess() Then
                ' DynamicInvoke wraps a thrown exception in TargetInvocationException, which
                ' reaches the caller directly.
                Return method.DynamicInvoke(parameters)
            ElseIf (priority = DispatcherPriority.Inactive) Then
                Throw New ArgumentException("InvalidPriority", "priority")
            End If

            Dim op As DispatcherOperation = BeginInvoke(priority, method, parameters)
            ' Blocks the calling thread for up to timeout while the owning thread processes the
            ' queue.
            op.Wait(timeout)
            Return op.Result
        End Function
        Public Function BeginInvoke(ByVal operation As [Delegate],
                                    ByVal ParamArray parameters() As Object) As DispatcherOperation
            Return BeginInvoke(DispatcherPriority.Normal, operation, parameters)
        End Function
        Public Function BeginInvoke(ByVal priority As DispatcherPriority,
                                    ByVal method As [Delegate],
                                    ByVal ParamArray parameters() As Object) As DispatcherOperation
            ' The operation is ordered by priority in _queue. The message only notifies the owning
            ' thread. A bare Nothing for parameters is one Nothing argument.
            If parameters Is Nothing Then parameters = New Object() {Nothing}
            ' The count passed is the array length, so BeginInvoke(p, m, Nothing) yields one
            ' Nothing argument and a count of 1.
            Dim op As DispatcherOperation = New DispatcherOperation(Me, method, priority, parameters, parameters.Length)

            _queue.Enqueue(priority, op)
            ' The message carries op, but ProcessQueue takes whatever has the highest priority in
            ' _queue, which need not be this operation.
            SafeNativeMethods.SendMessage(ThreadID, Message.Create(Me, _msgProcessQueue, Nothing, op))

            Return op
        End Function
        ''' <summary>
        ''' Any failure while removing the item from the queue is reported as False instead of being
        ''' thrown.
        ''' </summary>
        Friend Function Abort(ByVal operation As DispatcherOperation) As Boolean
            Try
                Me._queue.RemoveItem(New PriorityItem(Of DispatcherOperation)(operation))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' The native timer is recalculated outside the lock because UpdateWin32Timer may marshal
        ''' to the owning thread and take the lock there itself.
        ''' </summary>
        Friend Sub AddTimer(ByVal timer As DispatcherTimer)
            SyncLock (Me._instanceLock)
                If Not Me._hasShutdownFinished Then
                    Me._timers.Add(timer)
                    Me._timersVersion += 1
                End If
            End SyncLock
            Me.UpdateWin32Timer()
        End Sub
        Friend Sub RemoveTimer(ByVal timer As DispatcherTimer)
            SyncLock (Me._instanceLock)
                If Not Me._hasShutdownFinished Then
                    Me._timers.Remove(timer)
                    Me._timersVersion += 1
                End If
            End SyncLock
            Me.UpdateWin32Timer()
        End Sub

        ''' <summary>
        ''' Fires every timer that is due, then sets the native timer for the next due time.
        ''' </summary>
        Friend Sub PromoteTimers(ByVal currentTimeInTicks As Integer)
            ' Iterates a copy, so Promote can change _timers without invalidating the enumeration.
            ' A timer due at 1000 checked at 1005 gives -5, which is at most 0, so it fires.
            For Each timer As DispatcherTimer In Me._timers.ToList()
                If (timer._dueTimeInTicks - currentTimeInTicks <= 0) Then
                    timer.Promote()
                End If
            Next timer
            Me.UpdateWin32Timer()
        End Sub
        Public Shared Sub InitializeNativeLayer(ByVal g As Microsoft.Xna.Framework.Game)
            If _game Is Nothing Then
                _game = g
                SafeNativeMethods.RegisterWindowMessage("ProcessQueue", CInt(_msgProcessQueue))
            End If
        End Sub
        Public Shared Sub ValidatePriority(ByVal priority As DispatcherPriority, ByVal parameterName As String)
            If Not _foregroundPriorityRange.Contains(priority) AndAlso Not _backgroundPriorityRange.Contains(priority) AndAlso Not _idlePriorityRange.Contains(priority) AndAlso (priority <> DispatcherPriority.Inactive) Then
                Throw New InvalidEnumArgumentException(argumentName:=parameterName, invalidValue:=CInt(priority), enumClass:=GetType(DispatcherPriority))
            End If
        End Sub
        ''' <summary>
        ''' The recalculation always happens on the owning thread. From another thread it is queued
        ''' at Send priority and this call returns before the native timer changes.
        ''' </summary>
        Friend Sub UpdateWin32Timer()
            If CheckAccess() Then
                UpdateWin32TimerFromDispatcherThread(Nothing)
            Else
                BeginInvoke(DispatcherPriority.Send,
                            New DispatcherOperationCallback(
                                AddressOf UpdateWin32TimerFromDispatcherThread),
                            Nothing)
            End If
        End Sub
        ''' <summary>
        ''' Finds the earliest due time by difference. For timers due at 500, 300 and 400, 500 is
        ''' taken first, then 300 - 500 &lt; 0 replaces it, and 400 - 300 &gt; 0 keeps 300.
        ''' </summary>
        Private Function UpdateWin32TimerFromDispatcherThread(ByVal unused As Object) As Object
            SyncLock Me._instanceLock
                If Not Me._hasShutdownFinished Then
                    Dim oldDueTimeFound As Boolean = Me._dueTimeFound
                    Dim oldDueTimeInTicks As Integer = Me._dueTimeInTicks
                    Me._dueTimeFound = False
                    Me._dueTimeInTicks = 0
                    If (Me._timers.Count > 0) Then
                        For i As Integer = 0 To Me._timers.Count - 1
                            Dim timer As DispatcherTimer = Me._timers(i)
                            If (Not Me._dueTimeFound OrElse (timer._dueTimeInTicks - Me._dueTimeInTicks) < 0) Then
                                Me._dueTimeFound = True
                                Me._dueTimeInTicks = timer._dueTimeInTicks
                            End If
                        Next
                    End If
                    If Me._dueTimeFound Then
                        ' The timer is re-armed only when it is not set, when no due time was
                        ' known before, or when the earliest due time moved.
                        If ((Not Me._isWin32TimerSet OrElse Not oldDueTimeFound) OrElse (oldDueTimeInTicks <> Me._dueTimeInTicks)) Then
                            Me.SetWin32Timer(Me._dueTimeInTicks)
                        End If
                    ElseIf oldDueTimeFound Then
                        ' No timers remain but one was pending, so the native timer is cancelled.
                        Me.KillWin32Timer()
                    End If
                End If
                Return Nothing
            End SyncLock
        End Function
        Private Sub SetWin32Timer(ByVal dueTimeInTicks As Integer)
            ' A due time already in the past is clamped to 1 ms: due at 1000 with TickCount 1200
            ' gives -200, which becomes 1.
            Dim delay As Integer = (dueTimeInTicks - Environment.TickCount)
            If (delay < 1) Then
                delay = 1
            End If
            ' Id 2 lets WndProc tell dispatcher-timer expiry apart from id 1, which is used for
            ' background queue processing.
            SafeNativeMethods.SetTimer(Me.ThreadID, 2, delay, Nothing)
            Me._isWin32TimerSet = True
        End Sub
        Private Sub KillWin32Timer()
            SafeNativeMethods.KillTimer(Me.ThreadID, 2)
            Me._isWin32TimerSet = False
        End Sub
        Private Function CatchException(ByVal e As Exception) As Boolean
            Dim handled As Boolean = False
            Dim handlerReturned As Boolean = False
            Try
                ' Handled is read back from the shared args after every handler has run.
                RaiseEvent UnhandledException(Me, Me._unhandledExceptionEventArgs)
                handled = Me._unhandledExceptionEventArgs.Handled
                handlerReturned = True
            Finally
                If Not handlerReturned Then
                    handled = False
                End If
            End Try
            Return handled
        End Function
        Private Function ExceptionFilter(ByVal e As Exception) As Boolean
            Dim requestCatch As Boolean = True
            ' Each exception is tagged with ExceptionDataKey on its first pass, so the same
            ' exception reaching the filter again is not caught a second time.
            If e.Data.Contains(Me.ExceptionDataKey) Then
                Return False
            End If
            e.Data.Add(Me.ExceptionDataKey, Nothing)
            ' With no UnhandledException handler there is nothing to catch into, so the filter
            ' event is skipped and False is returned.
            requestCatch = Me.HasUnhandledExceptionHandler
            If requestCatch Then
                Me._exceptionFilterEventArgs.Initialize(e, requestCatch)
                Dim handlerReturned As Boolean = False
                Try
                    RaiseEvent UnhandledExceptionFilter(Me, Me._exceptionFilterEventArgs)
                    handlerReturned = True
                Finally
                    If handlerReturned Then
                        ' RequestCatch is taken from the args only if the filter handlers returned
                        ' normally; otherwise the value from before the event stands.
                        requestCatch = Me._exceptionFilterEventArgs.RequestCatch
                    End If
                End Try
            End If
            Return requestCatch
        End Function

        Public Sub PushFrame(ByVal frame As DispatcherFrame)
            ' Passing the current tick count makes SetWin32Timer use its 1 ms minimum, so native
            ' timer 2 fires almost at once and WndProc promotes any due timers.
            Me.SetWin32Timer(Environment.TickCount)
        End Sub
        Private Function RequestProcessing(Optional ByVal force As Boolean = False) As Boolean
            Dim priority As DispatcherPriority = Me._queue.MaxPriority
            Select Case priority
                ' The queue is empty or holds only inactive items, so nothing needs to be posted
                ' and the request counts as successful.
                Case DispatcherPriority.Invalid, DispatcherPriority.Inactive
                    Return True
            End Select
            ' If we were forced to and there is already something posted, then 
            ' clear it out first.

            If force Then
                If (Me._postedProcessingType = 1) Then
                    ' Cancels the outstanding background timer before a new request is chosen.
                    SafeNativeMethods.KillTimer(_Thread.ThreadID, 1)
                ElseIf (Me._postedProcessingType = 2) Then
                    Dim peekMsg As New Message()
                    ' Peeks with removal set, which takes the already-posted processing message
                    ' off the thread's queue.
                    SafeNativeMethods.PeekMessage(peekMsg, _Thread.ThreadID, _msgProcessQueue, _msgProcessQueue, True)
                End If
                Me._postedProcessingType = 0
            End If
            ' If we are running on a foreground priority, then we must use the
            ' window message.  Otherwise, we're ok with a background message.

            If _foregroundPriorityRange.Contains(priority) = True Then
                Return RequestForegroundProcessing()
            Else
                Return RequestBackgroundProcessing()
            End If
        End Function
        Private Function RequestForegroundProcessing() As Boolean
            If (Me._postedProcessingType >= 2) Then
                ' We've already requested foreground processing.
                Return True
            ElseIf (Me._postedProcessingType = 1) Then
                ' The message pump is running in background timer mode, but it is
                ' about to run an item of "Foreground" priority because a new higher
                ' priority item has shown up on the dispatcher queue. The outstanding
                ' background timer must be killed here so that a background item
                ' cannot run in the middle of the foreground work item.

                SafeNativeMethods.KillTimer(Me.ThreadID, 1)
            End If

            ' Set before posting, so later requests return early until ProcessQueue resets the
            ' type to 0.
            Me._postedProcessingType = 2

            Return SafeNativeMethods.PostMessage(Message.Create(Nothing, _msgProcessQueue, 0, 0))
        End Function
        ''' <summary>
        ''' Any outstanding request, timer or message, already covers background work.
        ''' </summary>
        Private Function RequestBackgroundProcessing() As Boolean
            If (Me._postedProcessingType >= 1) Then
                Return True
            End If
            If Me.IsInputPending Then
                ' While input is waiting, a 1 ms timer on id 1 is used instead of a posted
                ' message, so the queued input is handled first.
                Me._postedProcessingType = 1
                SafeNativeMethods.SetTimer(Me.ThreadID, 1, 1, Nothing)
                Return True
            End If
            Return Me.RequestForegroundProcessing()
        End Function
        Private Sub ProcessQueue()
            Dim priority As DispatcherPriority = DispatcherPriority.Invalid
            Dim operation As DispatcherOperation = Nothing

            SyncLock Me._instanceLock
                ' The posted request is being consumed here, so a new request is allowed again.
                Me._postedProcessingType = 0

                Dim noInputPending As Boolean = Not Me.IsInputPending

                priority = Me._queue.MaxPriority
                ' A foreground item always runs. A background item runs only when no input is
                ' pending: Background priority with a key queued skips the dequeue and re-requests
                ' processing, which arms timer 1.
                If (priority <> DispatcherPriority.Invalid) AndAlso (priority <> DispatcherPriority.Inactive) AndAlso
                   (_foregroundPriorityRange.Contains(priority) OrElse noInputPending) Then
                    operation = Me._queue.Dequeue()
                Else
                    priority = Me._queue.MaxPriority
                    Me.RequestProcessing()
                End If
            End SyncLock
            If (operation IsNot Nothing) Then
                ' Runs outside the lock, so other threads that add or remove timers are not
                ' blocked while the operation executes.
                operation.Invoke()
                operation.InvokeCompletions()
            End If
        End Sub
        Private Shared Sub CatchExceptionStatic(ByVal source As Object, ByVal e As ExceptionEventArgs)
            ' source must be a Dispatcher, or CType throws InvalidCastException.
            Dim dispatcher As Dispatcher = CType(source, Dispatcher)
            e.Handled = dispatcher.CatchException(e.Exception)
        End Sub
        Private Shared Sub ExceptionFilterStatic(ByVal source As Object, ByVal e As ExceptionEventArgs)
            Dim dispatcher As Dispatcher = CType(source, Dispatcher)
            e.Handled = dispatcher.ExceptionFilter(e.Exception)
        End Sub

#Region "Explicit IMessageFilter"

        ''' <summary>
        ''' This filter method and the next two accept every message without inspecting it; the real
        ''' handling is in WndProc.
        ''' </summary>
        Private Function DispachMessage(ByRef m As Message) As Boolean Implements IMessageFilter.DispachMessage

            Return True

        End Function
        Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage

            Return True
        End Function

        Private Function TranslateMessage(ByRef m As Message) As Boolean Implements IMessageFilter.TranslateMessage

            Return True
        End Function

        Private Function WndProc(ByRef m As Message) As Boolean Implements IMessageFilter.WndProc

            Dim msg As MessageType = m.Message
            ' Any message arriving while processing is disabled is an error, including messages
            ' unrelated to the queue.
            If (Me._disableProcessingCount > 0) Then
                Throw New InvalidOperationException("DispatcherProcessingDisabledButStillPumping")
            ElseIf (msg = _msgProcessQueue) Then
                Me.ProcessQueue()
            ElseIf ((msg = MessageType.WM_TIMER) AndAlso CInt(m.WParam) = 1) Then
                SafeNativeMethods.KillTimer(Me.ThreadID, 1)
                Me.ProcessQueue()
            ElseIf ((msg = MessageType.WM_TIMER) AndAlso CInt(m.WParam) = 2) Then
                ' Clears _isWin32TimerSet before promotion, so the following recalculation re-arms
                ' timer 2 for the next due time.
                Me.KillWin32Timer()
                Me.PromoteTimers(Environment.TickCount)
            Else
                ' m is passed as the operation's argument rather than captured, because VB does
                ' not allow a ByRef parameter inside a lambda. Other messages are translated and
                ' dispatched later, at Input priority.
                BeginInvoke(DispatcherPriority.Input,
                            Sub(queuedMessage As Message)
                                queuedMessage.HWnd = New Object

                                SafeNativeMethods.TranslateMessage(queuedMessage)
                                SafeNativeMethods.DispachMessage(queuedMessage)
                            End Sub, m)
            End If

            ' Every message is reported as handled, including ones only queued for later dispatch.
            Return True
        End Function

#End Region
    End Class

End Namespace
