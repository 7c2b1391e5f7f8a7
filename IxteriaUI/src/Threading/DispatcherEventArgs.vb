Option Strict On
Option Explicit On

Imports System
Imports System.Security

Namespace Threading
''' <summary>
'''  Dispatcher 事件类
''' </summary>
Public Class DispatcherEventArgs
    Inherits EventArgs

    ''' <summary>
    '''  构造方法
    ''' </summary>
    ''' <param name="dispatcher">Dispatcher</param>
    Friend Sub New(dispatcher As Dispatcher)
        ' The constructor is Friend, so only this assembly creates these arguments.
        _dispatcher = dispatcher
    End Sub

    ''' <summary>
    '''  获取事件调用自的Dispatcher
    ''' </summary>
    ''' <value>事件发生时的所处调度器</value>
    Public ReadOnly Property Dispatcher As Dispatcher
        Get
            ' Returns the dispatcher given at construction; it never changes afterwards.
            Return _dispatcher
        End Get
    End Property

    Private _dispatcher As Dispatcher
End Class
End Namespace
