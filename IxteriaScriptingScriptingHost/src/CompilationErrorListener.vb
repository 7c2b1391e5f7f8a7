' Turns compilation errors reported by the scripting engine into a callback. Each report's source,
' message, span, error code and severity are packed into a CompilationErrorEventArgs and passed to
' the handler given at construction.
Imports System.Security.Permissions
Imports Microsoft.Scripting.Hosting

Public Class CompilationErrorEventArgs
    Inherits EventArgs
    Public Property ScriptSource As Microsoft.Scripting.Hosting.ScriptSource
    Public Property Message As String
    Public Property SourceSpan As Microsoft.Scripting.SourceSpan
    Public Property ErrorCode As Integer
    Public Property Severity As Microsoft.Scripting.Severity
    Public Sub New(source As ScriptSource, message As String, span As Microsoft.Scripting.SourceSpan, errorCode As Integer, severity As Microsoft.Scripting.Severity)
        Me.ScriptSource = source
        Me.Message = message
        Me.SourceSpan = span
        Me.ErrorCode = errorCode
        Me.Severity = severity
    End Sub
End Class

Public Class CompilationErrorListener
    Inherits ErrorListener
    Public Property Source As ScriptTask
    Public Property Handler As EventHandler(Of CompilationErrorEventArgs)
    Public Sub New(task As ScriptTask, handler As EventHandler(Of CompilationErrorEventArgs))
        Me.Source = task
        Me.Handler = handler
    End Sub
    Public Overrides Sub ErrorReported(source As ScriptSource, message As String, span As Microsoft.Scripting.SourceSpan, errorCode As Integer, severity As Microsoft.Scripting.Severity)
        ' Called once per reported error. Handler must be set, because it is invoked directly. The
        ' sender is this listener, not the task in Source, and ScriptTask passes that sender on
        ' unchanged.
        Handler.Invoke(Me, New CompilationErrorEventArgs(source, message, span, errorCode, severity))
    End Sub
End Class
