Namespace Threading
    ''' <summary>
    ''' A delegate queued on a Dispatcher, with its arguments, state and result.
    ''' </summary>
    Public NotInheritable Class DispatcherOperation

        Public Event Completed As EventHandler
        Public Event Aborted As EventHandler

        Private ReadOnly _dispatcher As Dispatcher
        Private ReadOnly _method As [Delegate]
        Private ReadOnly _args As Object()
        Private ReadOnly _done As New System.Threading.ManualResetEvent(False)
        Private _status As DispatcherOperationStatus = DispatcherOperationStatus.Pending
        Private _result As Object

        Friend Sub New(dispatcher As Dispatcher, method As [Delegate], priority As DispatcherPriority, args As Object(), numArgs As Integer)
            _dispatcher = dispatcher
            _method = method
            Me.Priority = priority
            _args = args.Take(numArgs).ToArray()
        End Sub

        Public ReadOnly Property Dispatcher As Dispatcher
            Get
                Return _dispatcher
            End Get
        End Property

        Public ReadOnly Property Priority As DispatcherPriority

        Public ReadOnly Property Status As DispatcherOperationStatus
            Get
                Return _status
            End Get
        End Property

        Public ReadOnly Property Result As Object
            Get
                Return _result
            End Get
        End Property

        ''' <summary>
        ''' Waits until the operation has run or been aborted, or the timeout has passed. On the
        ''' dispatcher's own thread nothing else would run the queue meanwhile, so a pending
        ''' operation is taken out of the queue and run here.
        ''' </summary>
        Public Function Wait(timeout As TimeSpan) As DispatcherOperationStatus
            If _status = DispatcherOperationStatus.Pending AndAlso _dispatcher.CheckAccess() AndAlso _dispatcher.Abort(Me) Then
                Invoke()
                InvokeCompletions()
            Else
                _done.WaitOne(timeout)
            End If
            Return _status
        End Function

        ''' <summary>
        ''' Takes a pending operation out of the queue. False when it has already run.
        ''' </summary>
        Public Function Abort() As Boolean
            If _status <> DispatcherOperationStatus.Pending OrElse Not _dispatcher.Abort(Me) Then Return False
            _status = DispatcherOperationStatus.Aborted
            _done.Set()
            RaiseEvent Aborted(Me, EventArgs.Empty)
            Return True
        End Function

        ''' <summary>
        ''' Runs the delegate. An exception it throws goes to the dispatcher's handlers and is
        ''' thrown on when none handles it.
        ''' </summary>
        Friend Sub Invoke()
            _status = DispatcherOperationStatus.Executing
            Try
                _result = _method.DynamicInvoke(_args)
            Catch ex As System.Reflection.TargetInvocationException
                If Not _dispatcher.HandleException(ex.InnerException) Then Throw
            Finally
                _status = DispatcherOperationStatus.Completed
                _done.Set()
            End Try
        End Sub

        Friend Sub InvokeCompletions()
            RaiseEvent Completed(Me, EventArgs.Empty)
        End Sub

    End Class
End Namespace
