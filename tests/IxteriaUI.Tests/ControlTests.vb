Imports System.IO
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.UI.Controls
Imports Ixteria.UI.Effects
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Xunit

''' <summary>
''' Each test builds the sample game's title page from the XAML given to ShowTitle, then reaches one
''' control by name through Control(Of T) and checks its layout, events or drawing.
''' </summary>
Public Class ControlTests

    <Fact>
    Public Sub ProgressBar_AndScrollBar_FillTheirValuesShareOfTheRange()
        Dim game = ShowTitle("<Page>" &
                             "<ProgressBar Name='Loading' Location='40, 560' Size='200, 10' MinValue='50' MaxValue='150' Value='100' />" &
                             "<HScrollBar Name='Pan' Location='40, 580' Size='300, 10' MinValue='-100' MaxValue='100' Value='50' />" &
                             "</Page>")
        ' One frame lets each bar lay out its single fill child before its bounds are read.
        game.Frame()
        Dim loading = Control(Of ProgressBar)(game, "Loading")
        Dim pan = Control(Of HScrollBar)(game, "Pan")

        ' The fill takes the value's share of the range times the width: (100 - 50) / (150 - 50) =
        ' 0.5 of 200 is 100.
        Assert.Equal(New Rectangle(40, 560, 100, 10), loading.Children.Single().DrawBounds)
        ' (50 - -100) / (100 - -100) = 0.75 of 300 is 225, so a negative minimum is counted from,
        ' not from zero.
        Assert.Equal(New Rectangle(40, 580, 225, 10), pan.Children.Single().DrawBounds)
        loading.Value = 150
        ' At MaxValue the share is 1, so the fill spans the full 200.
        Assert.Equal(200, loading.Children.Single().DrawBounds.Width)

        ' A Foreground given to a bar stays through later layouts.
        Dim fill = Texture2DObject.GetPureColorTextureObject(Color.Gold, 4, 4, game.GraphicsDevice)
        ' The same texture object goes to both bars so Assert.Same can tell whether a later colour
        ' change or resize replaced it.
        loading.Foreground = fill
        pan.Foreground = fill
        loading.ForegroundColor = Color.Red
        pan.Size = New Vector2(320, 10)
        Assert.Same(fill, loading.Foreground)
        Assert.Same(fill, pan.Foreground)
    End Sub

    <Fact>
    Public Sub Button_WithAStyleName_TakesThatStyle_AndDraws()
        Dim game = ShowTitle("<Page />")
        Dim page = game.Pages("Title")

        ' The style name passed to the constructor is looked up, and the button starts with the
        ' first of that style's tint colours.
        Dim start As New Button("Start", page, "Default") With {.Size = New Vector2(120, 30)}
        Assert.Equal("Default", start.Style.Name)
        Assert.Equal(start.Style.ButtonTintColors(0), start.ButtonTintColor)
        ' Drawing through a fresh SpriteBatch checks that a styled button draws without throwing.
        page.Draw(New SpriteBatch(game.GraphicsDevice))
    End Sub

    <Fact>
    Public Sub ListBox_ListsItsItemsSource_AndAClickSelectsAnItem()
        Dim game = ShowTitle("<Page><ListBox Name='Saves' Location='40, 200' Size='200, 300' /></Page>")
        Dim saves = Control(Of ListBox)(game, "Saves")
        Dim events As New List(Of String)
        AddHandler saves.ItemClick, Sub(sender, e) events.Add("click " & e.Value)
        AddHandler saves.SelectionChanged, Sub(sender, e) events.Add("selected " & e.Value)
        AddHandler saves.ItemDblClick, Sub(sender, e) events.Add("double " & e.Value)
        ' One entry before the list's first frame, one after.
        saves.ItemsSource.Add("Dawn")
        game.Frame()
        saves.ItemsSource.Add("Dusk")

        ' Items are 20 pixels tall and stacked down from the list's top at y 200, so Dawn spans y
        ' 200-220 and Dusk spans y 220-240, whichever frame they were added in.
        Assert.Equal({New Rectangle(40, 200, 200, 20), New Rectangle(40, 220, 200, 20)}, saves.Items.Select(Function(item) item.AbsoluteBounds))
        ' The point (50, 225) falls inside Dusk's row.
        InputTests.Click(game, 50, 225)
        InputTests.Click(game, 50, 225)
        Assert.Equal("Dusk", saves.SelectedItem)
        ' The second click on the same item raises a double click and no new SelectionChanged,
        ' because the selection does not change.
        Assert.Equal({"click Dusk", "selected Dusk", "click Dusk", "double Dusk"}, events)
    End Sub

    ''' <summary>
    ''' A mouse message at (x, y), handed on as the game hands on what its input handlers report.
    ''' </summary>
    Private Shared Sub Send(game As GameRender, type As MessageType, x As Integer, y As Integer)
        Dim m = Message.Create(New Object(), type)
        m.Pt = New Point(x, y)
        ' Translate comes before dispatch, the order the game itself uses.
        game.TranslateMessage(m)
        game.DispachMessage(m)
    End Sub

    ''' <summary>
    ''' An element that counts the updates and draws it is given.
    ''' </summary>
    Private Class Probe
        Inherits UIElementBase
        ''' <summary>
        ''' Both counters start at zero and only the overrides below raise them; the probe draws
        ''' nothing itself.
        ''' </summary>
        Public Updates, Draws As Integer

        Public Sub New(parent As UIElementBase)
            MyBase.New("", parent)
        End Sub

        Public Overrides Sub Update(gameTime As GameTime)
            Updates += 1
        End Sub

        Public Overrides Sub Draw(SpriteBatch As SpriteBatch)
            Draws += 1
        End Sub
    End Class

    <Fact>
    Public Sub SliderBar_UpdatesAndDrawsItsThumb_AndTheFirstDragMovesItAsFarAsThePointer()
        Dim game = ShowTitle("<Page><SliderBar Name='Volume' Location='40, 500' Size='200, 20' SliderTexture='Images\Lake.xnb' /></Page>")
        Dim thumb = DirectCast(Control(Of SliderBar)(game, "Volume").Children.Single(), Image)
        thumb.Size = New Vector2(20, 20)
        ' The probe replaces the thumb's content, so the counts show how often the thumb passes
        ' updates and draws on to it.
        Dim probe As New Probe(thumb)
        thumb.Content = probe

        For i = 1 To 3
            game.Frame()
        Next
        game.Pages("Title").Draw(New SpriteBatch(game.GraphicsDevice))
        ' Three frames give three updates, but only the one explicit page Draw reaches the probe.
        Assert.Equal({3, 1}, {probe.Updates, probe.Draws})

        ' The press lands 5 pixels into the slider at (40, 500), and the move carries the pointer
        ' 10 pixels right.
        Send(game, MessageType.WM_LBUTTONDOWN, 45, 505)
        Send(game, MessageType.WM_MOUSEMOVE, 55, 505)
        ' On this first drag the thumb moves the full 10 pixels the pointer moved, and y stays at
        ' 0.
        Assert.Equal(New Vector2(10, 0), thumb.Location)
    End Sub

    <Fact>
    Public Sub VideoClip_KeepsTheSettingsItsXamlGaveBeforeItsPlayerExisted()
        Dim game = SampleGame.Install()
        WriteGameFile(Path.Combine("Videos", "Intro.xnb"), "64 48 2")
        WriteGameFile(Path.Combine("Pages", "Title.xaml"), "<Page><VideoClip Name='Intro' Video='Videos\Intro.xnb' IsLooped='True' IsMuted='True' Volume='0.5' /><VideoClip Name='Later' /></Page>")
        ' One frame after the start gives the clip's player time to be created.
        Show(game).Frame()
        Dim intro = Control(Of VideoClip)(game, "Intro")

        Assert.True(intro.PlayerReady)
        ' The looping, muting and volume values read from XAML before the player existed are still
        ' in place once it is ready.
        Assert.Equal({True, True}, {intro.IsLooped, intro.IsMuted})
        Assert.Equal(0.5F, intro.Volume)

        ' Settings made once the player exists, before it has a video, go with the video it plays.
        Dim later = Control(Of VideoClip)(game, "Later")
        later.IsLooped = True
        later.Volume = 0.25F
        ' Later plays the video already loaded by Intro.
        later.Play(intro.Video)
        Assert.True(later.IsLooped)
        Assert.Equal(0.25F, later.Volume)
    End Sub

    <Fact>
    Public Sub Image_Stretch_ScalesAPictureThatHasNoFile()
        Dim game = ShowTitle("<Page><Image Name='Fade' SizeMode='Stretch' Size='800, 600' /></Page>")
        Dim fade = Control(Of Image)(game, "Fade")

        fade.Foreground = Texture2DObject.GetPureColorTextureObject(Color.Black, 4, 4, game.GraphicsDevice)
        ' With Stretch, a 4 by 4 texture that has no file behind it reports the control's 800 by
        ' 600 as its size.
        Assert.Equal(New Vector2(800, 600), fade.Foreground.Size)
    End Sub

    <Fact>
    Public Sub Image_Trans_RunsItsEffectsProgress_ThenShowsTheNewPicture()
        Dim game = ShowTitle("<Page><Image Name='Lake' Foreground='Images\Lake.xnb' Size='800, 600' /></Page>")
        Dim lake = Control(Of Image)(game, "Lake")
        Dim dusk = Texture2DObject.GetPureColorTextureObject(Color.Navy, 800, 600, game.GraphicsDevice)
        Dim ended = False
        AddHandler lake.AnimationEnd, Sub(sender, e) ended = True

        lake.Background = dusk
        Dim fade As New TransMaskEffect(game)
        ' Trans is given the effect, the new picture and a duration of 0.5 s.
        lake.Trans(fade, dusk, TimeSpan.FromSeconds(0.5))
        ' The new picture becomes the Foreground at once; the effect only animates the change.
        Assert.Same(dusk, lake.Foreground)
        ' Half a second at 60 frames a second: half-way after 15 frames, done within 40.
        For i = 1 To 15
            game.Frame()
        Next
        ' 15 frames of 1/60 s make 0.25 s, which is half of 0.5 s.
        Assert.InRange(fade.Progress, 0.4F, 0.6F)
        For i = 16 To 40
            game.Frame()
        Next
        ' 40 frames make about 0.67 s, which is past the duration, so the progress is clamped to
        ' 1.
        Assert.Equal(1.0F, fade.Progress)
        Assert.True(ended)
        ' When the transition ends, AnimationEnd is raised and the effect's animation list is
        ' emptied.
        Assert.Empty(fade.Animations)
    End Sub
End Class
