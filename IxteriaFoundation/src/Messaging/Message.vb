' Models a window-style message for the game: a sender, a message type, two untyped parameters, a
' timestamp, the mouse position and a result slot. Create fills all of these, reading the mouse
' position from XNA at the moment of the call, while the constructors leave Time and Pt at their
' defaults. Disposing releases nothing; it only marks the message Invalid.
Imports Microsoft.Xna.Framework.Input
Imports Microsoft.Xna.Framework

Namespace Messaging
Public Class Message
    Implements IDisposable

    Public Property HWnd As Object
    Public Property Message As MessageType
    Public Property LParm As Object
    Public Property WParam As Object
    Public Property Time As Date
    Public Property Pt As Point
    Public Property Result As Object
    Public Property Invalid As Boolean = False

    Public Sub New()
        HWnd = Nothing : Message = MessageType.WM_NULL : LParm = Nothing : WParam = Nothing : Result = Nothing
    End Sub

    Public ReadOnly Property IsInputMessage As Boolean
        Get
            ' Static keeps this array for later calls on the same instance; any type not listed,
            ' including the default WM_NULL, gives False.
            Static inputMessages As MessageType() = {MessageType.WM_MOUSEACTIVATE, _
                                         MessageType.WM_KEYFIRST, MessageType.WM_KEYUP, _
                                         MessageType.WM_MOUSEFIRST, MessageType.WM_MOUSEWHEEL, _
                                         MessageType.WM_LBUTTONDOWN, MessageType.WM_LBUTTONUP, MessageType.WM_LBUTTONDBLCLK, _
                                         MessageType.WM_RBUTTONDOWN, MessageType.WM_RBUTTONUP, MessageType.WM_RBUTTONDBLCLK}

            Return inputMessages.Contains(Message)
        End Get
    End Property

    Public Sub New(ByVal sender As Object, ByVal msg As MessageType, Optional lparm As Object = Nothing)
        HWnd = sender : Message = msg : Me.LParm = lparm : WParam = Nothing : Result = Nothing
    End Sub

    Public Shared Function Create(ByVal hwnd As Object, ByVal msg As MessageType, Optional ByVal lparm As Object = Nothing, Optional wparm As Object = Nothing) As Message
        Dim m As MouseState = Mouse.GetState
        ' This is where the mouse is when the message is created, not necessarily where the input
        ' it describes happened.
        Dim pt As New Point(m.X, m.Y)
        Dim created As New Message(hwnd, msg, lparm)
        created.WParam = wparm : created.Time = Date.Now : created.Pt = pt
        Return created
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Invalid = True
            End If
        End If
        ' This is set even when disposing is False, so a later Dispose(True) no longer marks the
        ' message Invalid.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
