Imports Ixteria.Foundation.Algorithm
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

' Mono's WinForms and libgdiplus are not safe to use from several threads at once (the test host
' crashed now and then), so the test classes, which make windows and bitmaps, run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class AlgorithmTests

    <Fact>
    Public Sub Image_AlphaTextureIsOpaqueWhiteAndScalesToANewTexture()
        Using game As New Game()
            Dim graphics As New GraphicsDeviceManager(game)
            graphics.ApplyChanges()
            Dim alpha = Image.GetAlphaTexture(game.GraphicsDevice, New Vector2(4, 2))
            Assert.Equal(4, alpha.Width)
            Assert.Equal(2, alpha.Height)

            ' The extension form, as the resource textures use it.
            Dim scaled = alpha.Scale(8, 6)
            Assert.NotSame(alpha, scaled)
            Assert.Same(game.GraphicsDevice, scaled.GraphicsDevice)
            Assert.Equal(8, scaled.Width)
            Assert.Equal(6, scaled.Height)
            Dim pixels(8 * 6 - 1) As Color
            scaled.GetData(pixels)
            Assert.Equal(Color.White, pixels(3 * 8 + 4))
        End Using
    End Sub

    <Fact>
    Public Sub Image_GradientStepsFromTheTopRowToTheBottomRow_InBandsOfDivisorRows()
        Dim rows = Function(divisor As Integer)
                       Dim pixels(7) As Color
                       Image.GetGradientColorTexture(Nothing, New Vector2(2, 4), Color.Black, Color.White, divisor).GetData(pixels)
                       Return {0, 2, 4, 6}.Select(Function(i) pixels(i).R).ToArray()
                   End Function
        Assert.Equal(New Byte() {0, 85, 170, 255}, rows(1))
        Assert.Equal(New Byte() {0, 0, 170, 170}, rows(2))
    End Sub

    <Fact>
    Public Sub RandomBetween_StaysFromMinUpToMax()
        For i = 1 To 200
            Dim v = Ixteria.Foundation.Algorithm.Math.RandomBetween(2.0F, 5.0F)
            Assert.True(v >= 2.0F AndAlso v < 5.0F, v.ToString())
        Next
    End Sub

End Class
