Namespace Threading
    ''' <summary>
    ''' Raises Tick on its dispatcher's thread every Interval while it is started.
    ''' </summary>
    Public Class DispatcherTimer

        Public Event Tick As EventHandler

        ''' <summary>
        ''' Environment.TickCount at which the timer is next due.
        ''' </summary>
        Friend _dueTimeInTicks As Integer

        Private ReadOnly _dispatcher As Dispatcher
        Private _isEnabled As Boolean

        Public Sub New()
            Me.New(Global.Ixteria.UI.Threading.Dispatcher.CurrentDispatcher)
        End Sub

        Public Sub New(dispatcher As Dispatcher)
            _dispatcher = dispatcher
        End Sub

        Public ReadOnly Property Dispatcher As Dispatcher
            Get
                Return _dispatcher
            End Get
        End Property

        Public Property Interval As TimeSpan

        Public Property Tag As Object

        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return _isEnabled
            End Get
        End Property

        Public Sub Start()
            If Not _isEnabled Then
                _isEnabled = True
                _dueTimeInTicks = Environment.TickCount + CInt(Interval.TotalMilliseconds)
                _dispatcher.AddTimer(Me)
            End If
        End Sub

        Public Sub [Stop]()
            If _isEnabled Then
                _isEnabled = False
                _dispatcher.RemoveTimer(Me)
            End If
        End Sub

        ''' <summary>
        ''' Called by the dispatcher when the timer is due: sets the next due time and raises Tick.
        ''' </summary>
        Friend Sub Promote()
            _dueTimeInTicks = Environment.TickCount + CInt(Interval.TotalMilliseconds)
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

    End Class
End Namespace
