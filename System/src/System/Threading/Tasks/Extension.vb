' Runs a task and blocks until it ends.
Imports System.Threading
Imports System.Threading.Tasks

Namespace System.Threading.Tasks
Public Module Extension
    ''' <summary>
    ''' 同步线程的任务队列，可以避免异步执行的时候由于条件未达到而产生的并行时序错误
    ''' 并且采用这个函数可以很好的保证时序型队列任务操作的安全性
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub StartSynchronously([Me] As Task)
        Try
            ' Start throws for a task that was already started; that exception is swallowed so
            ' Wait still blocks.
            If Not [Me].IsCompleted Then
                Call [Me].Start()
            End If
        Catch ex As Exception

        End Try

        Call [Me].Wait()
    End Sub
  
End Module
End Namespace
