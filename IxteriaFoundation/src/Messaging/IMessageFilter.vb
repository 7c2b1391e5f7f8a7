Imports Ixteria.Foundation.IO
Namespace Messaging

    ''' <summary>
    ''' Message numbers follow the Win32 WM_ values; the FIRST/LAST pairs are inclusive bounds that
    ''' ThreadPool.SendMessage uses for its key and mouse range tests.
    ''' </summary>
    Public Enum MessageType As Integer
        WM_NULL = &H0

        WM_MOVE = &H3
        WM_SIZE = &H5

        WM_ACTIVATE = &H6

        WM_SETFOCUS = &H7
        WM_KILLFOCUS = &H8

        WM_ENABLE = &HA
        WM_SETTEXT = &HC
        WM_GETTEXT = &HD
        WM_GETTEXTLENGTH = &HE
        WM_FONTCHANGE = &H1D

        WM_MOUSEACTIVATE = &H21

        WM_KEYFIRST = &H100
        ''' <summary>
        ''' WM_KEYFIRST shares &amp;H100 with WM_KEYDOWN, so the key range &amp;H100 to &amp;H108
        ''' covers the down, up and system key messages.
        ''' </summary>
        WM_KEYLAST = &H108

        WM_KEYDOWN = &H100
        WM_KEYUP = &H101
        WM_SYSKEYDOWN = &H104
        WM_SYSKEYUP = &H105

        WM_TIMER = &H113

        WM_MOUSEFIRST = &H200
        ''' <summary>
        ''' WM_MOUSEWHEEL (&amp;H20A) is one past WM_MOUSELAST (&amp;H209), so the mouse range test
        ''' does not include it.
        ''' </summary>
        WM_MOUSELAST = &H209

        WM_MOUSEMOVE = &H200
        WM_MOUSEWHEEL = &H20A
        WM_LBUTTONDOWN = &H201
        WM_LBUTTONUP = &H202
        WM_LBUTTONDBLCLK = &H203
        WM_RBUTTONDOWN = &H204
        WM_RBUTTONUP = &H205
        WM_RBUTTONDBLCLK = &H206

        ''' <summary>
        ''' Values from WM_USER up lie outside every range test, so a filter keyed to one of them
        ''' fails all flag checks.
        ''' </summary>
        WM_USER = &H400
        WM_USER_RESERVED1 = &H401
        WM_USER_RESERVED2 = &H402
        WM_USER_RESERVED3 = &H403
        WM_USER_RESERVED4 = &H404

        ''' <summary>
        ''' The friendly aliases share the WM_ numbers, so KeyDown and WM_KEYDOWN are the same value
        ''' and compare equal.
        ''' </summary>
        KeyDown = WM_KEYDOWN
        KeyUp = WM_KEYUP
        MouseMove = WM_MOUSEMOVE
        MouseLeftDown = WM_LBUTTONDOWN
        MouseLeftUp = WM_LBUTTONUP
        MouseRightDown = WM_RBUTTONDOWN
        MouseRightUp = WM_RBUTTONUP
        MouseWheel = WM_MOUSEWHEEL

    End Enum

    ''' <summary>
    ''' 实现消息过滤器并派生创建派生消息过滤器
    ''' </summary>
    Public Interface IMessageFilter

        ''' <summary>
        ''' 消息处理，编写代码实现对消息的过滤，具体内容取决实现方法
        ''' </summary>
        ''' <param name="m">消息</param>
        ''' <returns>捕获标记</returns>
        Function WndProc(ByRef m As Message) As Boolean

        ''' <summary>
        ''' 分发消息处理，编写代码实现对序列化消息的处理
        ''' </summary>
        ''' <param name="m">序列化消息</param>
        ''' <returns>捕获标记</returns>
        Function DispachMessage(ByRef m As Message) As Boolean

        Function PreFilterMessage(ByRef m As Message) As Boolean
        Function TranslateMessage(ByRef m As Message) As Boolean

    End Interface

End Namespace
