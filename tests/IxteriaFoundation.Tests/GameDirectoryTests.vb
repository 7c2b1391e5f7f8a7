Imports System.IO
Imports Ixteria.Foundation.IO
Imports FileMode = Ixteria.Foundation.IO.FileMode

Public Class GameDirectoryTests

    Public Shared Iterator Function Directories() As IEnumerable(Of Object())
        Dim root = Path.Combine(Path.GetTempPath(), "ixteria-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        Yield New Object() {New FileSystemGameDirectory(root), ""}
        ' The isolated store is shared, so its entries live under a folder of their own.
        Yield New Object() {New IsolatedFileStorageGameDirectory(), "ixteria-" & Guid.NewGuid().ToString("N") & "/"}
    End Function

    <Theory>
    <MemberData(NameOf(Directories))>
    Public Sub GameDirectory_CreatesListsOpensAndDeletes(dir As GameDirectory, prefix As String)
        Assert.True(dir.CreateDirectory(prefix & "saves/slot"))
        Using s = dir.OpenFile(prefix & "saves/a.dat", FileMode.Create)
            s.Write(New Byte() {1, 2, 3}, 0, 3)
        End Using
        Using s = dir.OpenFile(prefix & "saves/a.dat", FileMode.Open, FileAccess.Read)
            Assert.Equal(3L, s.Length)
        End Using

        Assert.Equal({"a.dat"}, dir.GetFiles(prefix & "saves"))
        Assert.Equal({"slot"}, dir.GetDirectories(prefix & "saves"))
        Assert.True(dir.FileExists(prefix & "saves/a.dat"))
        Assert.True(dir.DirectoryExists(prefix & "saves/slot"))
        Assert.ThrowsAny(Of Exception)(Function() dir.OpenFile(prefix & "saves/missing.dat", FileMode.Open))

        ' A folder with contents goes only when the delete is recursive.
        Assert.False(dir.DeleteDirectory(prefix & "saves"))
        Assert.True(dir.DeleteFile(prefix & "saves/a.dat"))
        Assert.False(dir.FileExists(prefix & "saves/a.dat"))
        Assert.True(dir.DeleteDirectory(prefix & "saves", True))
        Assert.False(dir.DirectoryExists(prefix & "saves"))
        dir.DeleteDirectory(prefix)
    End Sub

    <Fact>
    Public Sub FileSystemGameDirectory_ReadsWindowsPaths()
        ' Game packages name their files as on Windows: "\" separators and any case.
        Dim root = Path.Combine(Path.GetTempPath(), "ixteria-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "Game", "Pages"))
        File.WriteAllText(Path.Combine(root, "Game", "Pages", "Title.xaml"), "<Page/>")
        Dim dir As New FileSystemGameDirectory(root)

        Assert.True(dir.FileExists("game\pages\title.xaml"))
        Assert.Equal({"Title.xaml"}, dir.GetFiles("Game\Pages"))
        Using reader As New StreamReader(dir.OpenFile("Game\PAGES\Title.xaml", FileMode.Open, FileAccess.Read))
            Assert.Equal("<Page/>", reader.ReadToEnd())
        End Using
        Assert.True(dir.CreateDirectory("Game\Saves\Slot"))
        Assert.True(Directory.Exists(Path.Combine(root, "Game", "Saves", "Slot")))
        Assert.False(dir.FileExists("Game\Pages\Missing.xaml"))
        Directory.Delete(root, True)
    End Sub

End Class
