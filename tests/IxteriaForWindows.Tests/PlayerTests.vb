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
    Public Sub Main_SkipsAZipThatFailsToUnpack_AndStillTakesTheOthersAndTheCommandLine()
        Dim dir = Path.GetDirectoryName(GetType(FormGameChooser).Assembly.Location)
        AddZip(dir, "Broken.zip", New MemoryStream(New Byte() {1, 2, 3, 4}))
        AddZip(dir, "Harbor.zip", ConfigurationOnlyPackage("Harbor Lights"))
        ' Main opens the program's log itself.
        If Debuger IsNot Nothing Then Debuger.TraceListener.Close()
        Try
            Program.Main("Story.rpk")
            Assert.Equal({"Story.rpk"}, g_externalFiles)
            Assert.True(File.Exists(Path.Combine(dir, "Harbor", "Configuration.xml")))
        Finally
            File.Delete(Path.Combine(dir, "Broken.zip"))
            File.Delete(Path.Combine(dir, "Harbor.zip"))
            Directory.Delete(Path.Combine(dir, "Harbor"), True)
        End Try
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

    ''' <summary>
    ''' The chooser on two installed games, its menu opened by a right-click on the list with the second game selected.
    ''' </summary>
    Private Shared Function ChooserWithMenuOnSecondGame() As FormGameChooser
        Dim dir = NewGamesFolder()
        AddZip(dir, "Lakeside.zip", SamplePackage())
        AddZip(dir, "Harbor.zip", ConfigurationOnlyPackage("Harbor Tale"))
        g_gameList = GetGames()
        Dim chooser As New FormGameChooser()
        chooser.Show()
        chooser.LB_GameList.SelectedIndex = 1
        ' A right-click's WM_CONTEXTMENU, at (-1, -1): the list opens its menu at its middle.
        Dim rightClick = System.Windows.Forms.Message.Create(chooser.LB_GameList.Handle, &H7B, chooser.LB_GameList.Handle, New IntPtr(-1))
        GetType(System.Windows.Forms.Control).GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(chooser.LB_GameList, {rightClick})
        Return chooser
    End Function

    <Fact>
    Public Sub Property_ShowsTheGameTheMenuWasOpenedOn()
        Using chooser = ChooserWithMenuOnSecondGame()
            Dim game = g_gameList(1)
            Dim text = AnswerMessageBox(AddressOf chooser.PropertyToolStripMenuItem.PerformClick, System.Windows.Forms.DialogResult.OK)
            Assert.Equal("Name: " & game.Name & Environment.NewLine & "Author: " & game.Author, text)
        End Using
    End Sub

    <Fact>
    Public Sub Menu_WithNoGameSelected_DoesNothing()
        Using chooser = ChooserWithMenuOnSecondGame()
            chooser.LB_GameList.SelectedIndex = -1
            chooser.StartToolStripMenuItem.PerformClick()
            chooser.DeleteToolStripMenuItem.PerformClick()
            chooser.PropertyToolStripMenuItem.PerformClick()
            Assert.True(chooser.Visible)
            Assert.Equal(2, g_gameList.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheGameFromDiskAndFromTheList()
        Using chooser = ChooserWithMenuOnSecondGame()
            Dim kept = g_gameList(0).Name, root = g_gameList(1).GameContentRoot
            Assert.Equal("Are you sure to delete this game?", AnswerMessageBox(AddressOf chooser.DeleteToolStripMenuItem.PerformClick, System.Windows.Forms.DialogResult.OK))
            Assert.False(g_fileStorage.DirectoryExists(root) OrElse g_fileStorage.FileExists(root & ".zip"))
            Assert.Equal({kept}, chooser.LB_GameList.Items.Cast(Of String))
            Assert.Equal({kept}, g_gameList.Select(Function(g) g.Name))
        End Using
    End Sub

End Class
