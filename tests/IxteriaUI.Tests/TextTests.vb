Imports Ixteria.UI.Controls
Imports Microsoft.Xna.Framework
Imports Xunit

Public Class TextTests

    <Fact>
    Public Sub Label_WrapsItsTextIntoLines_ThatRevealWithProgress()
        Dim game = ShowTitle("<Page><Label Name='Story' Location='40, 400' Size='100, 60' Text='Morning mist over the lake' /></Page>")
        Dim story = Control(Of Label)(game, "Story")

        ' The stand-in font is 10 pixels a character: each line is what stays narrower than 100.
        Assert.Equal({"Morning m", "ist over ", "the lake"}, story.VisibleLines)
        ' The lines laid out before (XAML lays the label out again) are gone from its children.
        Assert.Equal(3, story.Children.OfType(Of TextLine)().Count())
        ' Three lines a third each: at 0.75 the last line (from y 440) shows its first quarter.
        story.Progress = 0.75F
        Assert.Equal(New Vector2(65, 460), story.EndingPoint.Value)
        story.Progress = 0.5F
        Assert.Equal(New Vector2(40, 460), story.EndingPoint.Value)
        story.Progress = 1.0F
        Assert.Equal(New Vector2(140, 460), story.EndingPoint.Value)

        ' 24 words, 119 characters: cut until what is left fits, so no line is wider than the label.
        story.Text = String.Join(" ", Enumerable.Repeat("mist", 24))
        Assert.Equal(14, story.VisibleLines.Count)
        Assert.All(story.VisibleLines, Sub(line) Assert.InRange(line.Length, 1, 10))
        Assert.Equal(story.Text, String.Concat(story.VisibleLines))

        ' Widened, the text takes fewer lines, and the others leave the label.
        story.Size = New Vector2(300, 60)
        Assert.Equal(story.GetTextOfEachLine(), story.VisibleLines)
        Assert.Equal(story.VisibleLines.Count, story.Children.OfType(Of TextLine)().Count())
        ' A new style goes to every line.
        Dim style As New Ixteria.UI.Styles.TextStyle(game)
        story.TextStyle = style
        Assert.All(story.Children.OfType(Of TextLine)(), Sub(line) Assert.Same(style, line.TextStyle))
    End Sub

    <Fact>
    Public Sub Label_WithoutASize_IsAsWideAsItsText_OnOneLine()
        Dim game = ShowTitle("<Page><Label Name='Caption' Text='Lakeside Story' /></Page>")
        Dim caption = Control(Of Label)(game, "Caption")

        Assert.Equal(New Vector2(140, 20), caption.Size)
        Assert.Equal({"Lakeside Story"}, caption.GetTextOfEachLine())
        Assert.Single(caption.Children.OfType(Of TextLine)())
    End Sub

    <Fact>
    Public Sub TextLine_WithItsText_IsSizedToIt()
        Dim game = ShowTitle("<Page><Label Name='Story' /></Page>")
        Dim story = Control(Of Label)(game, "Story")

        Dim caption As New TextLine("Caption", story, "Lakeside", story.TextStyle)
        Assert.Equal(New Vector2(80, 20), caption.Size)
        Assert.Equal("Lakeside", caption.Content.Text)
        Assert.Equal(80, caption.Content.TextTexture.Texture.Width)
        ' New text releases the render target of the text it replaces.
        Dim old = caption.Content.TextTexture.Texture
        caption.Text = "Shore"
        Assert.True(old.IsDisposed)

        ' A line made with only its parent takes the game's text style.
        Dim bare As New TextLine(story)
        bare.Text = "Lake"
        Assert.Equal(New Vector2(40, 20), bare.Size)
        ' A typed line's text can be taken away, as a plain line's can.
        Dim typed As New TypeTextLine("Typed", story, "Lake", story.TextStyle)
        typed.Text = Nothing
        Assert.Null(typed.Content)
    End Sub
End Class
