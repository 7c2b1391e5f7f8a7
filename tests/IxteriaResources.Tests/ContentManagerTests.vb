Imports System.IO
Imports Microsoft.Xna.Framework
Imports Ixteria.Resources.ContentManagers

''' <summary>
''' Runs the same load checks against three managers that read identical content from a plain
''' folder, from the fixture's game directory and from this assembly's embedded resources.
''' </summary>
Public Class ContentManagerTests
    Implements IClassFixture(Of GameFixture)

    Private ReadOnly f As GameFixture

    Public Sub New(fixture As GameFixture)
        f = fixture
    End Sub

    Private Function Manager(kind As String) As BasicContentManager
        Select Case kind
            Case "basic"
                ' The basic manager is given the full path of the content folder, while the game
                ' directory manager is given "Game" relative to its storage.
                Return New BasicContentManager(f.Game.Services, Path.Combine(f.Root, "Game"))
            Case "directory"
                Return New GameDirectoryContentManager(f.Game.Services, "Game", f.Storage)
            Case Else
                Dim asm = GetType(ContentManagerTests).Assembly
                Return New ResourceStreamContentManager(f.Game.Services, asm.GetName().Name, asm)
        End Select
    End Function

    <Theory>
    <InlineData("basic")>
    <InlineData("directory")>
    <InlineData("resource")>
    Public Sub Manager_LoadsTextureTextBytes_AndTellsWhatExists(kind As String)
        Dim content = Manager(kind)

        ' The asset name carries its ".xnb": none is added, and the object is named without it.
        Dim hero = content.LoadTexture2D("Hero.xnb")
        Assert.Equal("Hero", hero.Name)
        Assert.Equal("Hero.xnb", hero.FileName)
        Assert.True(hero.IsLoaded)
        Assert.Equal(New Vector2(4, 2), hero.Size)

        Assert.Equal("Hello, Ixteria", content.LoadAllText("Hello.txt"))
        ' LoadAllBytes returns the file unchanged, byte for byte the embedded copy.
        Assert.Equal(GameFixture.Resource("Hero.xnb"), content.LoadAllBytes("Hero.xnb"))
        Assert.True(content.Exists("Hello.txt"))
        ' Exists answers False for a missing asset, while LoadAllText on one throws
        ' FileNotFoundException instead of returning empty text.
        Assert.False(content.Exists("Missing.xnb"))
        Assert.Throws(Of FileNotFoundException)(Function() content.LoadAllText("Missing.txt"))
    End Sub

    <Fact>
    Public Sub GameDirectoryManager_ReadsUnderItsRoot_AndLoadsFontsAndAudio()
        ' As GameRender loads a game: RootDirectory is the content root inside the storage.
        Dim content = DirectCast(f.Game.Content, GameDirectoryContentManager)
        ' The fixture replaced Game.Content, and the replacement holds the very storage object the
        ' fixture made.
        Assert.Same(f.Storage, content.PhysicalStorage)
        Assert.Equal("Game", content.RootDirectory)

        Dim hud = content.LoadSpriteFont("Hud.xnb")
        Assert.Equal("Hud", hud.Name)
        Assert.NotNull(hud.Font)
        Dim beep = content.LoadAudio("Beep.xnb")
        Assert.Equal("Beep", beep.Name)
        ' Beep.xnb holds the plain WAV the fixture writes, and it is still reported as XNA format.
        Assert.True(beep.IsXnaFormat)
    End Sub

End Class
