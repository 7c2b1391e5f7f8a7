Namespace Threading
''' <summary> DispatcherFrame: a special nested message pump</summary>
Public Class DispatcherFrame
    Inherits DispatcherObject

    Public Sub New()
        ' By default a frame stops when the dispatcher asks every frame to exit or begins shutting
        ' down.
        Me.New(True)
    End Sub
    Public Sub New(exitWhenRequested As Boolean)
        _exitWhenRequested = exitWhenRequested
        _continue = True
    End Sub
    ''' <summary>
    '''  Gets or sets the state of the frame. 
    ''' </summary>
    ''' <value>
    '''  A value indicating if the current frame will continue looping or not. True indicates that the frame should continue
    '''   looping; otherwise, false.
    ''' </value>
    Public Property [Continue] As Boolean
        Get
            Dim c As Boolean = _continue

            ' A frame built with exitWhenRequested reports False once the exit-all or shutdown
            ' flag is set, even while _continue is still True.
            If (c = True) AndAlso _exitWhenRequested Then
                Dim dispatcher As Dispatcher = Me.Dispatcher

                If dispatcher._exitAllFrames OrElse dispatcher._hasShutdownStarted OrElse (c = False) Then
                    Return False
                End If
            End If

            Return c
        End Get

        Set(value As Boolean)
            _continue = value
            ' Queues a no-op at Send priority so a waiting pump has work to process and reads
            ' Continue again.
            Me.Dispatcher.BeginInvoke(DispatcherPriority.Send, New DispatcherOperationCallback(AddressOf Continuation), Nothing)
        End Set
    End Property

    Private _continue As Boolean
    Private _exitWhenRequested As Boolean
    ''' <summary>
    ''' Does nothing; it exists only to be queued.
    ''' </summary>
    Private Shared Function Continuation(unused As Object) As Object
        Return Nothing
    End Function
End Class

End Namespace
