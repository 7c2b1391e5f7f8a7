' Base for objects tied to the dispatcher of the thread that created them. Access checks go
' through that dispatcher. Once DetachFromDispatcher clears it, CheckAccess returns True and
' VerifyAccess does nothing.
Imports System
Imports System.ComponentModel

Namespace Threading
''' <summary>
'''  提供一个自动生成的Dispatcher引用的Co-CurthDispatcher基类.
''' </summary>
Public MustInherit Class DispatcherObject

    ''' <summary>
    '''  构造方法
    ''' </summary>
    Protected Sub New()
        ' Captured once on the creating thread and kept unless the object is detached.
        _dispatcher = Dispatcher.CurrentDispatcher()
    End Sub

    ''' <summary>
    '''  获取当前调度程序检查访问 Visual.
    ''' </summary>
    ''' <value>创建该元素的线程的 Dispatcher.</value>
    Public ReadOnly Property Dispatcher As Dispatcher
        Get
            Return _dispatcher
        End Get
    End Property

    ''' <summary>
    '''  确定调用线程是否有权访问此 DispatcherObject.
    ''' </summary>
    ''' <returns>若调用线程的访问权限返回true.</returns>
    Public Function CheckAccess() As Boolean
        ' The field is read once into a local, so the null test and the call use the same
        ' reference.
        Dim dispatcher As Dispatcher = _dispatcher

        ' With no dispatcher, any thread has access. Otherwise the dispatcher decides.
        Return ((dispatcher Is Nothing) OrElse dispatcher.CheckAccess())
    End Function

    Friend Sub DetachFromDispatcher()
        _dispatcher = Nothing
    End Sub

    ''' <summary>
    '''  确定调用线程是否有权访问此 DispatcherObject.
    ''' </summary>
    ''' <exception cref="System.InvalidOperationException">没有权限时引发异常.</exception>
    Public Sub VerifyAccess()
        Dim dispatcher As Dispatcher = _dispatcher
        If (dispatcher IsNot Nothing) Then
            ' With no dispatcher, there is nothing to check and no exception.
            dispatcher.VerifyAccess()
        End If
    End Sub

    Private _dispatcher As Dispatcher
End Class

End Namespace
