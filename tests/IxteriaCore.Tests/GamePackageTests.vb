Imports System.IO
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports Ixteria.Core.GamePackage
Imports Ixteria.Foundation.IO

Public Class GamePackageTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a fresh Guid, so
    ''' extracted games from different tests never meet.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "ixcore-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly storage As FileSystemGameDirectory

    Private Const Configuration As String =
        "<Configuration><Name>Story</Name><Author>Ann</Author><WindowHeight>600</WindowHeight>" &
        "<WindowWidth>800</WindowWidth><Fps>60</Fps><Image>Images\Icon.png</Image>" &
        "<MouseSensitive>3</MouseSensitive><IsFullScreen>true</IsFullScreen>" &
        "<GPUAccelerationEnabled>true</GPUAccelerationEnabled></Configuration>"

    Public Sub New()
        Directory.CreateDirectory(root)
        storage = New FileSystemGameDirectory(root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The True argument deletes the folder recursively, including every folder a package
        ' extracted into it during the test.
        Directory.Delete(root, True)
    End Sub

    ''' <summary>A zip of the given files only, with no entries for their folders.</summary>
    Private Shared Function MakeZip(ParamArray files() As KeyValuePair(Of String, Byte())) As Byte()
        Using ms As New MemoryStream
            Using zip As New ZipOutputStream(ms)
                ' Disposing the ZipOutputStream finishes the archive before ToArray reads the
                ' bytes; IsStreamOwner False leaves ms open for the outer Using to dispose.
                zip.IsStreamOwner = False
                For Each file In files
                    ' Entry names are used as given, so "Pages/Title.rb" holds a folder path but
                    ' no separate folder entry is written; a package must create the folders
                    ' itself.
                    zip.PutNextEntry(New ZipEntry(file.Key))
                    zip.Write(file.Value, 0, file.Value.Length)
                Next
            End Using
            Return ms.ToArray
        End Using
    End Function

    Private Shared Function Entry(name As String, text As String) As KeyValuePair(Of String, Byte())
        Return New KeyValuePair(Of String, Byte())(name, Encoding.UTF8.GetBytes(text))
    End Function

    Private Shared Function Icon() As KeyValuePair(Of String, Byte())
        ' A 3 by 2 bitmap makes the later Size check prove the icon was decoded from the zip; the
        ' configuration names it "Images\Icon.png" with a backslash, while the entry uses a
        ' forward slash.
        Using bitmap As New Drawing.Bitmap(3, 2), ms As New MemoryStream
            bitmap.Save(ms, Drawing.Imaging.ImageFormat.Png)
            Return New KeyValuePair(Of String, Byte())("Images/Icon.png", ms.ToArray)
        End Using
    End Function

    <Fact>
    Public Sub Package_OpensByFileName_ExtractingWhenItsFolderIsMissing()
        ' Only Story.zip exists at first, with no Story folder, so the first open must extract to
        ' root/Story; the asserts that follow check this.
        File.WriteAllBytes(Path.Combine(root, "Story.zip"),
                           MakeZip(Entry("Configuration.xml", Configuration), Icon(), Entry("Pages/Title.rb", "# title")))

        Using game As New IxteriaGamePackage("Story.zip", storage)
            Assert.Equal("Story", game.GameContentRoot)
            Assert.True(File.Exists(Path.Combine(root, "Story", "Pages", "Title.rb")))
            Assert.Equal("Story", game.Name)
            Assert.Equal("Ann", game.Author)
            Assert.Equal(600, game.WindowHeight)
            Assert.Equal(800, game.WindowWidth)
            Assert.Equal(60, game.Fps)
            Assert.Equal(New Drawing.Size(3, 2), game.Image.Size)
            Assert.Equal(3, game.MouseSensitive)
            Assert.True(game.IsFullScreen)
            Assert.True(game.GPUAccelerationEnabled)
        End Using

        ' Its folder now exists, so the next open reads it without the zip's contents.
        File.WriteAllBytes(Path.Combine(root, "Story.zip"), MakeZip(Entry("Configuration.xml", "<Configuration><Name>Other</Name></Configuration>")))
        Using game As New IxteriaGamePackage("Story.zip", storage)
            Assert.Equal("Story", game.Name)
        End Using
    End Sub

    <Fact>
    Public Sub Package_InstalledFromStream_ReplacesTheFolder_AndSkipsEntriesClimbingOut()
        ' A leftover file in the target folder shows whether installing from a stream replaces the
        ' folder or merges into it.
        Directory.CreateDirectory(Path.Combine(root, "Story"))
        File.WriteAllText(Path.Combine(root, "Story", "Old.txt"), "old")
        ' Both later entries resolve to root itself: "../Escaped.txt" goes one level up, and
        ' "Pages/../../Escaped2.txt" goes down one level and up two.
        Dim zip = MakeZip(Entry("Configuration.xml", "<Configuration><Name>Story</Name><Fps>30</Fps></Configuration>"),
                          Entry("../Escaped.txt", "out"), Entry("Pages/../../Escaped2.txt", "out"))

        Using stream As New MemoryStream(zip), game As New IxteriaGamePackage("Story", stream, storage)
            Assert.Equal("Story", game.Name)
            Assert.Equal(30, game.Fps)
        End Using
        Assert.False(File.Exists(Path.Combine(root, "Story", "Old.txt")))
        Assert.False(File.Exists(Path.Combine(root, "Escaped.txt")))
        Assert.False(File.Exists(Path.Combine(root, "Escaped2.txt")))
    End Sub

    <Fact>
    Public Sub Package_Missing_ThrowsFileNotFound()
        ' Neither Nothing.zip nor a Nothing folder exists under root.
        Assert.Throws(Of FileNotFoundException)(Function() New IxteriaGamePackage("Nothing.zip", storage))
    End Sub

    <Fact>
    Public Sub Package_BrokenZip_FailsInsteadOfHanging()
        File.WriteAllBytes(Path.Combine(root, "Broken.zip"), Encoding.ASCII.GetBytes("this is not a zip file at all"))

        ' The open runs on a task with a 20 second limit. If it hangs, Wait returns False without
        ' throwing, and ThrowsAny fails. If it fails, Wait wraps the error in an
        ' AggregateException, so its InnerException is the package's exception.
        Dim open = Task.Run(Function() New IxteriaGamePackage("Broken.zip", storage))
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() open.Wait(TimeSpan.FromSeconds(20)))
        Assert.IsType(Of IOException)(ex.InnerException)
        ' The zip's own error is kept, and no half-extracted folder is left for the next open.
        Assert.NotNull(ex.InnerException.InnerException)
        ' The package is named Broken.zip, so a failed extraction would have left a Broken folder
        ' beside it.
        Assert.False(Directory.Exists(Path.Combine(root, "Broken")))
    End Sub

End Class
