Imports System.IO
Imports Ixteria.Core.GamePackage
Imports Xunit

''' <summary>
''' The chooser's jobs: listing the installed games, importing a package, finding the game to start.
''' </summary>
Public Class PlayerTests

    <Fact>
    Public Sub GetGames_ListsEachGameOnce_AndSkipsABrokenPackage()
        Dim dir = NewGamesFolder()
        AddZip(dir, "Lakeside.zip", SamplePackage())
        AddZip(dir, "Harbor.zip", ConfigurationOnlyPackage("Harbor Lights"))
        AddZip(dir, "Broken.zip", New MemoryStream(New Byte() {1, 2, 3, 4}))

        ' First start: the zip is unpacked beside itself.
        Dim games = GetGames()
        Assert.Equal({"Harbor Lights", "Lakeside Story"}, games.Select(Function(g) g.Name).OrderBy(Function(n) n))
        Assert.True(File.Exists(Path.Combine(dir, "Lakeside", "GameLoop.rb")))
        games.ForEach(Sub(g) g.Dispose())

        ' Later starts: the folder and its zip are one game.
        games = GetGames()
        Assert.Equal({"Harbor Lights", "Lakeside Story"}, games.Select(Function(g) g.Name).OrderBy(Function(n) n))
        Assert.Equal({"Harbor", "Lakeside"}, games.Select(Function(g) g.GameContentRoot).OrderBy(Function(n) n))
        games.ForEach(Sub(g) g.Dispose())
    End Sub

    <Fact>
    Public Sub ImportedPackage_IsFoundByNameAndByFolder()
        NewGamesFolder()
        ' What the Load button's import does with "Lake.rpk".
        Using stream = g_fileStorage.OpenFile("Lake.zip", Ixteria.Foundation.IO.FileMode.Create, FileAccess.ReadWrite)
        End Using
        Dim game As New IxteriaGamePackage("Lake", SamplePackage(), g_fileStorage)
        g_gameList.Add(game)

        Assert.Same(game, GameThread.Find("Lakeside Story"))
        Assert.Same(game, GameThread.Find("Lake"))
        Assert.Throws(Of InvalidOperationException)(Function() GameThread.Find("Elsewhere"))
        ' Listed again on the next start.
        game.Dispose()
        Assert.Equal({"Lakeside Story"}, GetGames().Select(Function(g) g.Name))
    End Sub

End Class
