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
    End Sub
End Class
