Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public Class XnaExtensionTests
    <Fact>
    Public Sub PureColorTextureAndItsSize()
        ' Width is 3 and height is 2.
        Dim texture As Texture2D = Color.Red.GetPureColorTexture(3, 2, Nothing)
        Assert.Equal(New Vector2(3, 2), texture.GetSize())
        ' Six elements, for 3 × 2 pixels.
        Dim pixels(5) As Color
        texture.GetData(pixels)
        Assert.All(pixels, Sub(p) Assert.Equal(Color.Red, p))
        Dim none As Texture2D = Nothing
        ' Called on Nothing, GetSize returns Zero instead of throwing.
        Assert.Equal(Vector2.Zero, none.GetSize())
    End Sub

    <Fact>
    Public Sub RectangleTextureColoursTheTopRowAndTheLeftColumn()
        ' Only the 5×2 size shapes the texture, and the 10,10 position does not.
        Dim texture = New Rectangle(10, 10, 5, 2).GenerateRetangleTexture(Nothing, c:=Color.Red)
        Dim pixels(9) As Color
        texture.GetData(pixels)
        ' Pixels are row-major: the whole top row is red, and only the first pixel of the second
        ' row is.
        Assert.Equal({"#####", "#...."}, {0, 1}.Select(Function(row) String.Concat(pixels.Skip(row * 5).Take(5).Select(Function(p) If(p = Color.Red, "#", ".")))))
    End Sub

    <Fact>
    Public Sub PreMultiplyAlphasScalesColoursByAlpha()
        Dim texture As New Texture2D(Nothing, 2, 1)
        texture.SetData({New Color(200, 100, 50, 128), New Color(10, 20, 30, 255)})
        texture.PreMultiplyAlphas()
        Dim pixels(1) As Color
        texture.GetData(pixels)
        ' Each channel is scaled by 128/255: 200→100, 100→50, 50→25.
        Assert.Equal(New Color(100, 50, 25, 128), pixels(0))
        ' At full alpha the colour is unchanged.
        Assert.Equal(New Color(10, 20, 30, 255), pixels(1))
    End Sub

    <Fact>
    Public Sub PointsVectorsAndIntersectionDepth()
        ' Rounded once, halves up.
        Assert.Equal(New Point(1, 3), New Vector2(1, 3).ToPoint())
        Assert.Equal(New Point(1, 3), New Vector2(1.4F, 2.6F).ToPoint())
        ' 1.5 becomes 2 and 2.5 becomes 3, so halves go up.
        Assert.Equal(New Point(2, 3), New Vector2(1.5F, 2.5F).ToPoint())
        Assert.Equal(New Vector2(2, 3), New Point(2, 3).ToVector2())
        ' The rectangles overlap by 2 horizontally, giving -2, and their equal vertical centres
        ' give the full -4.
        Assert.Equal(New Vector2(-2, -4), GetIntersectionDepth(New Rectangle(0, 0, 4, 4), New Rectangle(2, 0, 4, 4)))
        ' Separate rectangles give Zero.
        Assert.Equal(Vector2.Zero, GetIntersectionDepth(New Rectangle(0, 0, 4, 4), New Rectangle(10, 0, 4, 4)))
    End Sub

    <Fact>
    Public Sub TryChangeResolutionAppliesTheBackBufferSize()
        Using game As New Game()
            Dim graphics As New GraphicsDeviceManager(game)
            Dim actual As Vector2
            ' The size actually applied comes back through the ByRef argument.
            Assert.True(graphics.TryChangeResolution(New Vector2(640, 360), actual))
            Assert.Equal(New Vector2(640, 360), actual)
            ' The viewport's title-safe area matches the new back buffer size.
            Assert.Equal(New Rectangle(0, 0, 640, 360), game.GraphicsDevice.Viewport.TitleSafeArea)
        End Using
    End Sub
End Class
