Imports System.Reflection
Imports Ixteria.UI.Compoents
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Xunit

Public Class FpsTests

    <Fact>
    Public Sub Fps_CountsTheFramesDrawnInTheLastWholeSecond()
        Dim game = SampleGame.Install()
        game.Start()
        Dim fps As New FPS(game, New SpriteBatch(game.GraphicsDevice))
        game.Components.Add(fps)
        ' Game.Draw is not public, so it is called through reflection to drive the FPS component
        ' with GameTime values the test chooses; the private frameRate field is read the same way.
        Dim draw = GetType(Game).GetMethod("Draw", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim frameRate = GetType(FPS).GetField("frameRate", BindingFlags.Instance Or BindingFlags.NonPublic)

        ' 20 frames a second for a second, then 10 frames a second for a second.
        For i = 1 To 20
            draw.Invoke(game, {New GameTime(TimeSpan.FromMilliseconds(50 * i), TimeSpan.FromMilliseconds(50), False)})
        Next
        ' 20 frames end exactly at 1000 ms, and no whole second has closed yet, so the reported
        ' rate is still 0.
        Assert.Equal(0, frameRate.GetValue(fps))
        For i = 1 To 11
            draw.Invoke(game, {New GameTime(TimeSpan.FromMilliseconds(1000 + 100 * i), TimeSpan.FromMilliseconds(100), False)})
            ' The first frame at 1100 ms closes the first second, and the 20 frames counted in it
            ' are published.
            If i = 1 Then Assert.Equal(20, frameRate.GetValue(fps))
        Next
        ' Frames at 1100 to 2000 ms are 10 frames; the eleventh frame, at 2100 ms, closes that
        ' second and publishes 10.
        Assert.Equal(10, frameRate.GetValue(fps))
    End Sub

End Class
