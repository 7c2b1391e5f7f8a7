Imports System.IO
Imports Ixteria.Foundation.Diagnostics

''' <summary>
''' Shows the log a game's scripts and host write while it runs: the Tracer named after the game,
''' kept in its content root as GameRender creates it.
''' </summary>
Public Class FormViewLog
    ''' <summary>
    ''' The game's name, as the chooser lists it.
    ''' </summary>
    Public Property GameName As String

    ''' <summary>
    ''' One entry a paragraph, oldest first: its time, then the traced text.
    ''' </summary>
    Public Function GetLogText() As String
        Dim game = GameThread.Find(GameName)
        Dim sb As New System.Text.StringBuilder()
        For Each entry In Tracer.Add(game.Name, Path.Combine(game.GameContentRoot, game.Name)).Log
            sb.AppendLine(entry.Item1.ToString())
            sb.AppendLine(entry.Item2)
            sb.AppendLine()
        Next
        Return sb.ToString()
    End Function

    Private Sub FormViewLog_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        ' The default instance is reused, so the log is read again each time it is shown.
        If Visible Then
            Me.Text = "Log - " & GameName
            TB_Log.Text = GetLogText()
        End If
    End Sub
End Class
