' README example for the UI library: the player's game window on the sample game, whose GameLoop.rb
' shows the title page; the example prints that page's control tree.
Imports Ixteria.UI.Controls
Imports Microsoft.Xna.Framework

' The game's default log is named from the GuidAttribute of the loaded .exe, as for the player.
<Assembly: System.Runtime.InteropServices.Guid("c18110f3-97ea-427a-8dd7-18266ae11763")>

Module Example

    Sub Main()
        ' The player's own start-up (its log, the DownloadedGames folder beside the program) and game
        ' list, then the game the chooser lists as "Lakeside Story", as GameThread starts it.
        Program.Main()
        g_gameList = GetGames()
        g_gamePkg = GameThread.Find("Lakeside Story")
        Dim game As New GameRender(g_gamePkg)
        AddHandler game.Shown, AddressOf Game_Shown
        ' Ends by disposing the game, which ends the process.
        game.Run()
    End Sub

    ''' <summary>
    ''' Once the game has loaded (GameLoop.rb's LoadContent has shown the title page), prints its tree.
    ''' </summary>
    Private Sub Game_Shown(sender As Object, e As EventArgs)
        Dim game = DirectCast(sender, GameRender)
        game.Components.Add(New TreePrinter(game))
    End Sub

    ''' <summary>
    ''' Lets the game run a few frames, prints the shown page's control tree and exits the game.
    ''' </summary>
    Private Class TreePrinter
        Inherits GameComponent

        Private m_frames As Integer

        Public Sub New(game As Game)
            MyBase.New(game)
        End Sub

        Public Overrides Sub Update(gameTime As GameTime)
            m_frames += 1
            If m_frames = 5 Then
                Print(DirectCast(Game, GameRender).RootFrame.Content, "")
                Console.Out.Flush()
                Game.Exit()
            End If
        End Sub

        Private Sub Print(control As UIElementBase, indent As String)
            Console.WriteLine("{0}{1} ""{2}"" {3}", indent, control.GetType().Name, control.Name, control.AbsoluteBounds)
            If TypeOf control Is Label Then
                For Each line In DirectCast(control, Label).VisibleLines
                    Console.WriteLine("{0}  | {1}", indent, line)
                Next
            ElseIf TypeOf control Is TextLine Then
                Console.WriteLine("{0}  | {1}", indent, DirectCast(control, TextLine).Text)
            End If
            For Each child In control.Children
                Print(child, indent & "  ")
            Next
        End Sub
    End Class

End Module
