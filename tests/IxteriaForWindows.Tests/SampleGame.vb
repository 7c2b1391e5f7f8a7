Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Ixteria.Core.GamePackage
Imports Microsoft.Xna.Framework

''' <summary>
''' The player's game window on the sample package, driven step by step as Game.Run drives it.
''' (Run itself ends with Dispose, and disposing the game ends the process.)
''' </summary>
Friend Module SampleGame

    ''' <summary>
    ''' The sample installed in a fresh games folder, opened by its zip's name as the chooser lists it.
    ''' </summary>
    Function Install() As GameRender
        AddZip(NewGamesFolder(), "Lakeside.zip", SamplePackage())
        Return New GameRender(New IxteriaGamePackage("Lakeside.zip", g_fileStorage))
    End Function

    Private Sub Invoke(game As GameRender, name As String, ParamArray args() As Object)
        Try
            GetType(Game).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(game, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Device, services, input, GameLoop.rb, then LoadContent (as XNA's Initialize calls it).
    ''' </summary>
    <Extension>
    Sub Start(game As GameRender)
        Invoke(game, "Initialize")
    End Sub

    <Extension>
    Sub Frame(game As GameRender)
        Invoke(game, "Update", New GameTime(TimeSpan.Zero, TimeSpan.FromTicks(game.Fps), False))
    End Sub

    <Extension>
    Sub Finish(game As GameRender)
        Invoke(game, "UnloadContent")
    End Sub

    ''' <summary>
    ''' Writes a file of the installed sample, relative to its folder.
    ''' </summary>
    Sub WriteGameFile(relativePath As String, text As String)
        Dim file = Path.Combine(g_fileStorage.PhysicalPath, "Lakeside", relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
    End Sub

    ''' <summary>
    ''' Empties this thread's message queue.
    ''' </summary>
    Sub DrainQueue(game As GameRender)
        Dim m As Ixteria.Foundation.Messaging.Message = Nothing
        Do While game.PeekMessage(m, Ixteria.Foundation.Threading.Thread.CurrentThread.ThreadID, True)
        Loop
    End Sub

    ''' <summary>
    ''' A second window on the same package, as a later start of the game.
    ''' </summary>
    <Extension>
    Function Reopen(game As GameRender) As GameRender
        Return New GameRender(GameRender.GamePackage)
    End Function
End Module
