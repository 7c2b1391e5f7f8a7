Imports System.Collections
Imports System.IO
Imports System.Threading
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Ixteria.Resources.ResourceManager

Public Class ResourceObjectTests
    Implements IClassFixture(Of GameFixture)

    Private ReadOnly f As GameFixture

    Public Sub New(fixture As GameFixture)
        f = fixture
    End Sub

    ''' <summary>
    ''' Polls every 20 ms for up to three seconds and returns the condition's last value, so an
    ''' awaited state that never comes fails the assertion instead of hanging the run.
    ''' </summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim clock = Stopwatch.StartNew()
        While Not condition() AndAlso clock.ElapsedMilliseconds < 3000
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

#Region "Texture2DObject"

    <Fact>
    Public Sub Texture_LoadsThroughGameContent_AndScales()
        ' Given the game, the constructor loads at once, so IsLoaded is true without a call to
        ' Load.
        Dim hero As New Texture2DObject("Hero", "Hero.xnb", f.Game)
        Assert.True(hero.IsLoaded)
        Assert.Equal(New Vector2(4, 2), hero.Size)

        ' Scale by 0.5 halves each side, turning 4 by 2 into 2 by 1, while Scale(10, 6) sets width
        ' and height directly.
        Dim half = hero.Scale(0.5F)
        Assert.Equal(2, half.Width)
        Assert.Equal(1, half.Height)
        Dim sized = hero.Scale(10, 6)
        Assert.Equal(10, sized.Width)
        Assert.Equal(6, sized.Height)
    End Sub

    <Fact>
    Public Sub Texture_MissingAsset_Throws()
        ' The content load fails, and so does the raw-bytes fallback.
        Dim missing As New Texture2DObject("Missing", "Missing.xnb")
        ' After the throw the object is still not loaded.
        Assert.Throws(Of FileNotFoundException)(Function() missing.Load(f.Game))
        Assert.False(missing.IsLoaded)
    End Sub

    <Theory>
    <InlineData(AnchorPoint.LeftUpper, 0, 0)>
    <InlineData(AnchorPoint.LeftMiddle, 0, 1)>
    <InlineData(AnchorPoint.LeftLower, 0, 2)>
    <InlineData(AnchorPoint.RightUpper, 4, 0)>
    <InlineData(AnchorPoint.RightMiddle, 4, 1)>
    <InlineData(AnchorPoint.RightLower, 4, 2)>
    <InlineData(AnchorPoint.Center, 2, 1)>
    Public Sub Texture_AnchorPoint_FollowsWidthAndHeight(anchor As AnchorPoint, x As Single, y As Single)
        ' Anchors are pixel offsets on the 4 by 2 texture: right is x 4, lower is y 2, and middle
        ' and centre take the halves, 2 and 1.
        Dim hero = Texture2DObject.LoadFromData(f.Game.GraphicsDevice, GameFixture.Resource("Hero.xnb"))
        Assert.Equal(New Vector2(x, y), hero.GetAnchorPoint(anchor))
    End Sub

    <Fact>
    Public Sub Texture_LoadFromData_PremultipliesAlpha_AndResizesToHeightAndWidth()
        Dim data = GameFixture.Resource("Hero.xnb")
        ' GetData(Of Color) reads the pixels as they were stored after loading.
        Dim pixels = Texture2DObject.LoadFromData(f.Game.GraphicsDevice, data).GetData(Of Color)()
        ' (200, 0, 0, 128) becomes about 128 / 255 * 200 (the decoder may round 200 by one); opaque
        ' pixels keep their colour.
        Assert.InRange(pixels(0).R, CByte(99), CByte(100))
        Assert.Equal(CByte(128), pixels(0).A)
        Assert.Equal(New Color(0, 255, 0, 255), pixels(1))

        ' Height comes before width.
        Dim resized = Texture2DObject.LoadFromData(f.Game.GraphicsDevice, data, 3, 8, False)
        ' Asked for 3 then 8, the texture comes out 8 wide and 3 high.
        Assert.Equal(New Vector2(8, 3), resized.Size)
    End Sub

#End Region

    <Fact>
    Public Sub Font_LoadsThroughGameContent_AndMeasuresWrappingInsideTheRectangle()
        Dim hud As New FontObject("Hud", "Hud.xnb")
        ' Load reports success by returning True.
        Assert.True(hud.Load(f.Game))
        Assert.True(hud.IsLoaded)

        ' The stand-in font is 10 pixels a character and 20 a line. Inside 100 pixels nothing wraps.
        Dim fits = hud.MeasureString("ab", New Rectangle(0, 0, 100, 20))
        ' Each pair holds a character and the offset read for it: 'a' gives 10 and 'b' gives 20 on
        ' the first line.
        Assert.Equal({New Vector2(10, 0), New Vector2(20, 0)}, fits.Select(Function(t) t.Item2))

        ' Inside 35 pixels four characters fit a line, and every fourth one starts the next line.
        Dim wrapped = hud.MeasureString("abcdefgh", New Rectangle(0, 0, 35, 60))
        ' Wrapping keeps every character in order and adds none.
        Assert.Equal("abcdefgh", New String(wrapped.Select(Function(t) t.Item1).ToArray))
        Assert.Equal({New Vector2(10, 0), New Vector2(20, 0), New Vector2(30, 0), New Vector2(0, 20),
                      New Vector2(10, 20), New Vector2(20, 20), New Vector2(30, 20), New Vector2(0, 40)},
                     wrapped.Select(Function(t) t.Item2))
    End Sub

#Region "AudioObject"

    <Fact>
    Public Sub Audio_Play_PlaysThenStops_AndCompletesOnStopIndex()
        ' The sound is the fixture's 0.2 second silent WAV.
        Dim beep = AudioObject.LoadFromData("Beep", "Beep.xnb", GameFixture.Wave(0.2))
        Dim completed As New Concurrent.ConcurrentQueue(Of Integer)
        AddHandler beep.Completed, Sub(s, e) completed.Enqueue(e.Value)

        ' Play returns the index of the new play entry, 0 for the first.
        Assert.Equal(0, beep.Play())
        Assert.True(WaitFor(Function() beep.Instance.State = SoundState.Playing))
        Assert.True(WaitFor(Function() beep.Instance.State = SoundState.Stopped))
        ' The playing thread waits for Stop before it completes.
        Thread.Sleep(200)
        Assert.Empty(completed)

        ' Stopping entry 0 releases its waiting thread, which raises Completed with that index.
        beep.Stop(0)
        Assert.True(WaitFor(Function() completed.Count = 1))
        Assert.Equal(0, completed.First)
        ' A stopped entry keeps its place, so the next play gets the next index.
        Assert.Equal(1, beep.Play())
        beep.Stop()
    End Sub

    <Fact>
    Public Sub Audio_PlayWithLoopAndVolume_AppliesThem_AndCompletesAtTheEnd()
        Dim beep = AudioObject.LoadFromData("Beep", "Beep.xnb", GameFixture.Wave(0.2))
        Dim completed As New Concurrent.ConcurrentQueue(Of Integer)
        AddHandler beep.Completed, Sub(s, e) completed.Enqueue(e.Value)

        ' Played once at half volume, the sound completes at its end without any call to Stop.
        Assert.Equal(0, beep.Play(False, 0.5F))
        Assert.True(WaitFor(Function() completed.Count = 1))
        Assert.Equal(0, completed.First)
        Assert.Equal(0.5F, beep.Volume)
        Assert.False(beep.IsLoop)

        ' A looped play runs until Stop, which stops every play and starts the indexes again.
        Assert.Equal(1, beep.Play(True, 1.0F))
        Assert.True(WaitFor(Function() beep.Instance.State = SoundState.Playing))
        ' 400 ms is twice the sound's length, so a state still Playing shows that it looped.
        Thread.Sleep(400)
        Assert.Equal(SoundState.Playing, beep.Instance.State)
        beep.Stop()
        ' Stop without an index has stopped the instance by the time it returns, with no waiting
        ' needed.
        Assert.Equal(SoundState.Stopped, beep.Instance.State)
        Assert.True(WaitFor(Function() completed.Count = 2))
        ' After a full Stop, indexes start again from 0.
        Assert.Equal(0, beep.Play())
        beep.Stop()
    End Sub

    <Fact>
    Public Sub Audio_UnreadableData_ThrowsArgumentException()
        ' 64 zero bytes are not a readable sound, and LoadFromData throws ArgumentException rather
        ' than returning an unloaded object.
        Assert.Throws(Of ArgumentException)(Function() AudioObject.LoadFromData("Noise", "Noise.xnb", New Byte(63) {}))
    End Sub

    <Fact>
    Public Sub Audio_LoadsAnAiffThroughNAudio()
        Dim aiff As New MemoryStream
        ' 3200 bytes at 8000 samples a second, 16-bit mono, is 3200 / 2 / 8000 = 0.2 seconds;
        ' ToArray still reads the MemoryStream after the writer is disposed.
        Using writer As New NAudio.Wave.AiffFileWriter(aiff, New NAudio.Wave.WaveFormat(8000, 16, 1))
            writer.Write(New Byte(3199) {}, 0, 3200)
        End Using
        Dim tone = AudioObject.LoadFromData("Tone", "Tone.aiff", aiff.ToArray())
        Assert.True(tone.IsLoaded)
        Assert.False(tone.IsXnaFormat)
        ' An NAudio sound does not loop, and keeps the volume it is given.
        Assert.False(tone.IsLoop)
        tone.Volume = 50
        Assert.Equal(50.0F, tone.Volume)
    End Sub

#End Region

End Class
