' Holds a copy of an XNA GameTime's three values as plain properties, and ToGameTime builds an
' equivalent GameTime from them.
Imports Microsoft.Xna.Framework

Namespace Runtime
Public Class GameTimeEventArgs
    ''' <summary>
    ''' Nothing for a TimeSpan is TimeSpan.Zero.
    ''' </summary>
    Public Property ElapsedGameTime As System.TimeSpan = Nothing
    Public Property IsRunningSlowly As Boolean
    Public Property TotalGameTime As System.TimeSpan = Nothing

    Public Sub New()

    End Sub

    Public Sub New(g As GameTime)
        ElapsedGameTime = g.ElapsedGameTime
        IsRunningSlowly = g.IsRunningSlowly
        TotalGameTime = g.TotalGameTime
    End Sub

    Public Function ToGameTime() As GameTime
        Return New GameTime(TotalGameTime, ElapsedGameTime, IsRunningSlowly)
    End Function
End Class
End Namespace
