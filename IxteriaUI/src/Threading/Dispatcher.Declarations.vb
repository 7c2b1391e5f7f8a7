Imports System.Collections.Concurrent
Imports Ixteria.Foundation.Messaging

Namespace Threading

    Partial Public NotInheritable Class Dispatcher

#Region " Declarations "

        ''' <summary>
        ''' Foreground work runs at once: Loaded to Send.
        ''' </summary>
        Private Shared ReadOnly _foregroundPriorityRange As New PriorityRange(DispatcherPriority.Loaded, DispatcherPriority.Send)
        Private Shared ReadOnly _backgroundPriorityRange As New PriorityRange(DispatcherPriority.Background, DispatcherPriority.Input)
        Private Shared ReadOnly _idlePriorityRange As New PriorityRange(DispatcherPriority.SystemIdle, DispatcherPriority.ContextIdle)

        ''' <summary>
        ''' The message that asks the owning thread to run its queue; a user message, apart from
        ''' the input messages.
        ''' </summary>
        Private Shared ReadOnly _msgProcessQueue As MessageType = MessageType.WM_USER

        Private Shared _game As Microsoft.Xna.Framework.Game

        ''' <summary>
        ''' Marks an exception once it has been through the filter. Exception.Data takes only
        ''' serializable keys, hence a string.
        ''' </summary>
        Private Shared ReadOnly ExceptionDataKey As Object = GetType(Dispatcher).FullName & ".ExceptionFilter"

        Friend _exitAllFrames As Boolean
        Friend _hasShutdownStarted As Boolean

#End Region

        Shared Sub New()
            Dispachers = New ConcurrentDictionary(Of Integer, Dispatcher)()
        End Sub

        ''' <summary>
        ''' Passes an exception thrown by a queued operation through UnhandledExceptionFilter and
        ''' UnhandledException. True when a handler has handled it.
        ''' </summary>
        Friend Function HandleException(e As Exception) As Boolean
            If _exceptionFilterEventArgs Is Nothing Then _exceptionFilterEventArgs = New DispatcherUnhandledExceptionFilterEventArgs(Me)
            If _unhandledExceptionEventArgs Is Nothing Then _unhandledExceptionEventArgs = New DispatcherUnhandledExceptionEventArgs(Me)
            Dim args As New ExceptionEventArgs(e)
            ExceptionFilterStatic(Me, args)
            If Not args.Handled Then Return False
            _unhandledExceptionEventArgs.Initialize(e, False)
            CatchExceptionStatic(Me, args)
            Return args.Handled
        End Function

    End Class

End Namespace
