' Carries an exception together with a Handled flag. Handled starts False in both constructors,
' and the parameterless one leaves Exception as Nothing.
Option Strict On
Option Explicit On

Imports System

Namespace Threading

    Public Class ExceptionEventArgs
        Inherits EventArgs

#Region "Properties"
        Public Property Exception As Exception
        Public Property Handled As Boolean
#End Region

        Public Sub New()
            Me.Exception = Nothing
            Me.Handled = False
        End Sub

        Public Sub New(e As Exception)
            Me.Exception = e
            Me.Handled = False
        End Sub
    End Class

End Namespace
