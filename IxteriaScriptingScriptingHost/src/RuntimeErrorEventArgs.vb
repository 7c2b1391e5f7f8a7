' Carries the exception from a failed script run; without one, Error defaults to a plain new
' Exception.
Imports Microsoft.Scripting.Hosting
Imports System.Security.Permissions
Public Class RuntimeErrorEventArgs
    Inherits EventArgs
    Public Property [Error] As Exception = New Exception
    Public Sub New()
    End Sub
    Public Sub New(e As Exception)
        Me.Error = e
    End Sub
End Class
