Imports Ixteria.Core.GamePackage

''' <summary>
''' Body of the thread the chooser starts for a game: the game window runs on it until the game
''' exits, and disposing the game ends the process.
''' </summary>
Public Class GameThread

    ''' <summary>
    ''' The installed package listed under this display name, or installed in this folder (an import
    ''' names the game after its file).
    ''' </summary>
    Public Shared Function Find(name As String) As GamePackageBase
        Return g_gameList.First(Function(pkg) pkg.Name = name OrElse pkg.GameContentRoot = name)
    End Function

    ''' <param name="state">The game's name, as the chooser lists it.</param>
    Public Shared Sub Start(state As Object)
        Try
            g_gamePkg = Find(CStr(state))
            Dim game As New GameRender(g_gamePkg)
            game.Run()
        Catch ex As Exception
            Debuger.TraceListener.WriteLine("{0}: {1}" & vbCrLf & "{2}", Now.ToString, ex.Message, ex.StackTrace)
        End Try
    End Sub

End Class
