Imports System.IO
Imports System.Xml.Linq
Imports Ixteria.UI.Controls
Imports Ixteria.UI.Metadata
Imports Ixteria.UI.Xaml
Imports Microsoft.Xna.Framework
Imports Xunit

''' <summary>
''' The sample game, started with its title page laid out from the given XAML.
''' </summary>
Friend Module TitlePage
    ''' <summary>
    ''' The XAML has to be written to Pages/Title.xaml before Show starts the game, because the
    ''' start is when the pages are built.
    ''' </summary>
    Function ShowTitle(xaml As String) As GameRender
        Dim game = SampleGame.Install()
        WriteGameFile(Path.Combine("Pages", "Title.xaml"), xaml)
        Return Show(game)
    End Function

    ''' <summary>
    ''' Starts the game: GameLoop.rb's LoadContent loads the package, builds the pages in a frame and
    ''' shows the title.
    ''' </summary>
    Function Show(game As GameRender) As GameRender
        ' Start runs the game's content loading, so the pages exist by the time this returns.
        game.Start()
        Return game
    End Function

    ''' <summary>
    ''' This looks the name up only on the Title page; DirectCast throws if the control found is of
    ''' another type.
    ''' </summary>
    Function Control(Of T As UIElementBase)(game As GameRender, name As String) As T
        Return DirectCast(game.Pages("Title").FindControl(name), T)
    End Function
End Module

Public Class PageTests

    <Fact>
    Public Sub TitlePage_BuildsItsControlsFromItsXaml()
        Dim game = ShowTitle("<Page>" &
                             "<Image Name='Lake' Foreground='Images\Lake.xnb' Size='800, 600' Opacity='0.5' />" &
                             "<Label Name='Heading' Location='40, 60' Size='300, 40' Text='Lakeside Story'>" &
                             "<Label.TextStyle TextColor='255, 200, 0, 255' /></Label>" &
                             "<ListBox Name='Saves' Location='40, 200' Size='200, 300' />" &
                             "</Page>")
        Dim page = game.Pages("Title")

        ' The children appear in the order their elements were written in the XAML.
        Assert.Equal({"Lake", "Heading", "Saves"}, page.Children.Select(Function(c) c.Name))
        Assert.Equal({GetType(Image), GetType(Label), GetType(ListBox)}, page.Children.Select(Function(c) c.GetType()))
        Dim lake = DirectCast(page.Children(0), Image)
        ' The Foreground path is loaded into a texture, and its width is read from that texture.
        Assert.Equal(800, lake.Foreground.Texture.Width)
        Assert.Equal(0.5F, lake.Opacity)
        Dim heading = DirectCast(page.Children(1), Label)
        Assert.Equal(New Vector2(40, 60), heading.Location)
        Assert.Equal({"Lakeside Story"}, heading.VisibleLines)
        ' The property element gives the label a style of its own, its colour in 0-255 channels.
        Assert.Equal(New Color(255, 200, 0, 255), heading.TextStyle.TextColor)
    End Sub

    <Fact>
    Public Sub Converters_ReadWhatTheyWrite_InACultureWithADecimalComma()
        Dim game = ShowTitle("<Page />")
        Dim previous = Threading.Thread.CurrentThread.CurrentCulture
        ' The German culture writes decimals with a comma, while the converter must still read
        ' "40.5" with a point; Finally puts the thread's previous culture back for later tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim vectors As New Ixteria.UI.Metadata.Vector2Converter(game)
            Assert.Equal(New Vector2(40.5F, 60), vectors.ConvertFromString("40.5, 60"))
            ' A value written by ConvertToString under this culture has to parse back to the same
            ' vector.
            Assert.Equal(New Vector2(0.5F, 1.5F), vectors.ConvertFromString(vectors.ConvertToString(New Vector2(0.5F, 1.5F))))
            ' A colour with no name of its own is written in 0-255 channels too.
            Dim colors As New Ixteria.UI.Metadata.ColorConverter(game)
            ' The colour is written and then read back under the comma culture, and must come back
            ' equal.
            Assert.Equal(New Color(12, 34, 56, 255), colors.ConvertFromString(colors.ConvertToString(New Color(12, 34, 56, 255))))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = previous
        End Try
    End Sub

    <Fact>
    Public Sub FrameControls_OnTheSamplesTitlePage_HoldsTheUnnamedLabelAndItsLine_EachByItsOwnName()
        Dim game = Show(SampleGame.Install())
        Dim heading = game.Pages("Title").Children.OfType(Of Label)().Single()
        Dim line = heading.Children.Single()

        Dim controls = game.RootFrame.Controls
        ' A label and line with no Name get generated names that begin with their type's name.
        Assert.StartsWith("Label_", heading.Name)
        Assert.StartsWith("TextLine_", line.Name)
        ' The frame's Controls dictionary holds each element under its generated name.
        Assert.Same(heading, controls(heading.Name))
        Assert.Same(line, controls(line.Name))
    End Sub

    ''' <summary>
    ''' A game's own page type, whose layout must give its heading.
    ''' </summary>
    Public Class ChapterPage
        Inherits Page
        Public Sub New(frame As Ixteria.UI.Compoents.Frame)
            MyBase.New("Chapter", frame)
        End Sub
        ''' <summary>
        ''' With CanBeNull:=False, Heading must be given in the page's XAML.
        ''' </summary>
        <XamlAware(CanBeNull:=False)>
        Public Property Heading As String
    End Class

    <Fact>
    Public Sub Xaml_MandatoryProperty_IsAppliedWhenGiven_AndNamedWhenMissing()
        Dim game = ShowTitle("<Page />")
        Dim chapter As New ChapterPage(game.RootFrame)

        ' LoadFromXaml sets the Heading attribute and adds the Label child under the name it was
        ' given.
        chapter.LoadFromXaml(XElement.Parse("<ChapterPage Heading='Dawn'><Label Name='Mist' /></ChapterPage>"))
        Assert.Equal("Dawn", chapter.Heading)
        Assert.Equal("Mist", chapter.Children.Single().Name)
        ' Loading the same element without Heading throws an ArgumentException whose message names
        ' the missing property.
        Dim ex = Assert.Throws(Of ArgumentException)(Sub() XamlReader.Load(XElement.Parse("<ChapterPage><Label /></ChapterPage>"), New ChapterPage(game.RootFrame), game))
        Assert.Contains("Heading", ex.Message)
    End Sub
End Class
