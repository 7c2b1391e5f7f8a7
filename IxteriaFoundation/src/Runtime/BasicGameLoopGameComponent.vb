Imports Microsoft.Xna.Framework

Namespace Runtime
''' <summary>
''' Base for game loop components. Update runs before Draw in each frame.
''' </summary>
Public MustInherit Class BasicGameLoopGameComponent

    Public MustOverride Sub Initialize()
    Public MustOverride Sub LoadContent()
    Public MustOverride Sub UnloadContent()

    'Update always happen before Draw.
    Public MustOverride Sub Update(gameTime As GameTimeEventArgs)
    Public MustOverride Sub Draw(gameTime As GameTimeEventArgs)

    'Control whether the Update method will be called by the game loop.
    'The Draw method will not be called when this flag is set to fault or the game component instance is not registerd on a game.
    Public Property Enabled As Boolean
    Public Property Game As Game

    Public Sub New()
        ' Leaves Game as Nothing.
        Me.New(Nothing)
    End Sub

    ''' <param name="g">Game instance. Just init the value and not add to the game.Components collection.</param>
    Public Sub New(g As Game)
        Game = g
        ' Components start disabled, so Enabled must be set to True before Update runs.
        Enabled = False
    End Sub

End Class

End Namespace
