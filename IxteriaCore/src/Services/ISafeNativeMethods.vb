Imports MS.Internal.Threading
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Foundation.Runtime

Namespace Services

    Public Interface ISafeNativeMethods

        Property Timers As List(Of Tuple(Of Date, Win32Timer))
        Property Hwnds As List(Of IMessageFilter)

        Sub SetTimer(hwnd As Integer, nIDEvent As Integer, interval As Integer, Optional callback As TickEventHandler = Nothing)
        Sub KillTimer(hwnd As Integer, nIDEvent As Integer)
        Sub UpdateTimers(gameTime As GameTimeEventArgs)

        ''' <summary>
        ''' Gets a message from the calling thread's message queue.
        ''' </summary>
        ''' <param name="m">A Message reference variable that receives message information from the application message queue</param>
        ''' <param name="tid">A value that specifies which thread will be used to receive a message</param>
        Function GetMessage(ByRef m As Message, ByVal tid As Integer) As Boolean

        Function PeekMessage(ByRef m As Message,
             ByVal tid As Integer,
             ByVal removeMessage As Boolean) As Boolean

        ''' <summary>
        ''' Gets a message from the calling thread's message queue.
        ''' </summary>
        ''' <param name="m">A Message reference variable that receives message information from the application message queue</param>
        ''' <param name="tid">A value that specifies which thread will be used to receive a message</param>
        ''' <param name="from">A value that specifies the integer value of the lowest message value to be used</param>
        ''' <param name="to">A value that specifies the integer value of the highest message value to be used</param>
        Function GetMessage(ByRef m As Message,
                    ByVal tid As Integer,
                    ByVal from As MessageType,
                    ByVal [to] As MessageType) As Boolean

        ''' <summary>
        ''' Determines whether there is a message in the calling thread's message queue. If a message <br/>
        ''' is present and the message matches the specified message filter the function returns the Message.
        ''' </summary>
        ''' <param name="m">>A Message reference variable that receives message information from the application message queue</param>
        ''' <param name="tid">Value that specifies which thread will be used to receive a message</param>
        ''' <param name="from">A value that specifies the integer value of the lowest message value to be used</param>
        ''' <param name="to">A value that specifies the integer value of the highest message value to be used</param>
        ''' <param name="removeMessage">Defines whether the thread should removing a message from the queue or not</param>
        Function PeekMessage(ByRef m As Message,
                     ByVal tid As Integer,
                    ByVal from As MessageType,
                     ByVal [to] As MessageType,
                     ByVal removeMessage As Boolean) As Boolean

        Function PostMessage(m As Ixteria.Foundation.Messaging.Message) As Boolean
        Function SendMessage(m As Ixteria.Foundation.Messaging.Message) As Boolean

        Function PostMessage(tid As Integer, m As Ixteria.Foundation.Messaging.Message) As Boolean
        Function SendMessage(tid As Integer, m As Ixteria.Foundation.Messaging.Message) As Boolean

        Function DispachMessage(ByRef m As Ixteria.Foundation.Messaging.Message) As Boolean
        Function TranslateMessage(ByRef m As Ixteria.Foundation.Messaging.Message) As Boolean

        ''' <summary>
        ''' 注册消息接受者窗口类
        ''' </summary>
        ''' <param name="hwnd">消息接受者</param>
        Function RegisterWindowClass(hwnd As Ixteria.Foundation.Messaging.IMessageFilter) As Boolean

        ''' <summary>
        ''' 注销消息接受者窗口类
        ''' </summary>
        ''' <param name="hwnd">消息接受者</param>
        Function UnRegisterWindowClass(hwnd As Ixteria.Foundation.Messaging.IMessageFilter) As Boolean

        ''' <summary>
        ''' 定义消息类型
        ''' </summary>
        ''' <param name="name">消息名字</param>
        ''' <param name="value">消息数值</param>
        Function RegisterWindowMessage(ByVal name As String, ByVal value As Integer) As Boolean

        Function GetQueueStatus(ByVal flag As UInt32) As UInt32

    End Interface

End Namespace
