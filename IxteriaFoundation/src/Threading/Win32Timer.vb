Namespace Global.MS.Internal.Threading
    Public Delegate Sub TickEventHandler(sender As Object, e As EventArgs)

    ''' <summary>
    ''' A timer of thread Hwnd (a thread id) with the id EventID, ticking every Interval ms. Its owner
    ''' calls FireTick when an interval has passed and drops it once Invalid is set.
    ''' </summary>
    Public Class Win32Timer
        Public Property Hwnd As Integer
        Public Property EventID As Integer
        Public Property Interval As Integer
        Public Property Invalid As Boolean

        Public Event Tick As TickEventHandler

        Private m_callback As TickEventHandler

        Public Sub New(hwnd As Integer, nIDEvent As Integer, interval As Integer, callback As TickEventHandler)
            Me.Hwnd = hwnd
            EventID = nIDEvent
            Me.Interval = interval
            m_callback = callback
        End Sub

        ''' <summary>
        ''' Raises Tick, then calls the callback; both get the elapsed time as EventArgs(Of TimeSpan).
        ''' </summary>
        Public Sub FireTick(elapsed As TimeSpan)
            Dim e As New Global.System.EventArgs(Of TimeSpan)(elapsed)
            RaiseEvent Tick(Me, e)
            If m_callback IsNot Nothing Then m_callback(Me, e)
        End Sub
    End Class
End Namespace
