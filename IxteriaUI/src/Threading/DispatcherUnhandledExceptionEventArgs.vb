Namespace Threading
    ''' <summary>
    ''' Arguments of Dispatcher.UnhandledException; a handler sets Handled to stop the exception.
    ''' </summary>
    Public Class DispatcherUnhandledExceptionEventArgs
        Inherits DispatcherEventArgs

        Friend Sub New(dispatcher As Dispatcher)
            MyBase.New(dispatcher)
        End Sub

        Public ReadOnly Property Exception As Exception

        Public Property Handled As Boolean

        Friend Sub Initialize(e As Exception, handled As Boolean)
            _Exception = e
            Me.Handled = handled
        End Sub
    End Class

    ''' <summary>
    ''' Arguments of Dispatcher.UnhandledExceptionFilter; a handler clears RequestCatch to let the
    ''' exception pass the UnhandledException handlers.
    ''' </summary>
    Public Class DispatcherUnhandledExceptionFilterEventArgs
        Inherits DispatcherEventArgs

        Friend Sub New(dispatcher As Dispatcher)
            MyBase.New(dispatcher)
        End Sub

        Public ReadOnly Property Exception As Exception

        Public Property RequestCatch As Boolean

        Friend Sub Initialize(e As Exception, requestCatch As Boolean)
            _Exception = e
            Me.RequestCatch = requestCatch
        End Sub
    End Class
End Namespace
