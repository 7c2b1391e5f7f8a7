Imports System.IO
Imports System.IO.IsolatedStorage
Imports ICSharpCode.SharpZipLib.Zip
Imports Ixteria.Common.Helper

''' <summary>
''' xUnit makes a new instance for each test, so each test gets its own temporary root, and Dispose
''' deletes it recursively.
''' </summary>
Public Class FileTests
    Implements IDisposable

    ''' <summary>
    ''' The "N" format gives 32 hex digits with no hyphens, so the folder name stays unique and
    ''' contains no separators.
    ''' </summary>
    Private ReadOnly root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "systests_" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' This creates any missing parent folders, writes the text, and returns the file's full path.
    ''' </summary>
    Private Function Write(relative As String, text As String) As String
        Dim file As String = Path.Combine(root, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    <Fact>
    Public Sub Md5OfFileAndOfStream()
        ' The expected hash is uppercase hex with no separators, and the file form and the stream
        ' form must give the same string.
        Const abcMd5 As String = "900150983CD24FB0D6963F7D28E17F72"
        Assert.Equal(abcMd5, New FileInfo(Write("abc.txt", "abc")).GetMd5Hash())
        Dim stream As New MemoryStream(Text.Encoding.ASCII.GetBytes("abc"))
        Assert.Equal(abcMd5, GetStreamMd5Hash(stream))
        ' GetStreamMd5Hash closes the stream it hashes.
        Assert.False(stream.CanRead)
        Assert.Throws(Of FileNotFoundException)(Function() New FileInfo(Path.Combine(root, "missing")).GetMd5Hash())
    End Sub

    <Fact>
    Public Sub DirectoryCopyToCopiesTheTree()
        Write("src/a.txt", "new")
        Write("src/sub/b.txt", "b")
        Dim dst As String = Path.Combine(root, "dst")
        Write("dst/a.txt", "old")
        Dim src As New DirectoryInfo(Path.Combine(root, "src"))
        ' The two-argument CopyTo overwrites dst/a.txt, changing "old" to "new", and copies
        ' subfolders as well.
        src.CopyTo(dst)
        Assert.Equal("new", File.ReadAllText(Path.Combine(dst, "a.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(dst, "sub", "b.txt")))

        ' The three-argument form does not overwrite unless asked to.
        Write("dst2/sub/b.txt", "old")
        ' dst2/sub/b.txt already exists, so with overwrite set to False the copy fails with an
        ' IOException.
        Assert.ThrowsAny(Of IOException)(Sub() src.CopyTo(Path.Combine(root, "dst2"), False))
        src.CopyTo(Path.Combine(root, "dst2"), True)
        Assert.Equal("b", File.ReadAllText(Path.Combine(root, "dst2", "sub", "b.txt")))

        Dim seen As New List(Of String)
        ' ForEach goes through subfolders, and with the ".txt" filter it visits a.txt, then
        ' sub/b.txt.
        src.ForEach(Sub(f) seen.Add(f.Name), ".txt")
        Assert.Equal({"a.txt", "b.txt"}, seen)
        Dim parallelSeen As New Concurrent.ConcurrentBag(Of String)
        ' ParallelForEach takes several extensions; the bag gives no order, so the names are
        ' sorted before they are compared.
        src.ParallelForEach(Sub(f) parallelSeen.Add(f.Name), ".txt", ".png")
        Assert.Equal({"a.txt", "b.txt"}, parallelSeen.OrderBy(Function(n) n))
        ' With no extensions every file is taken, as ForEach takes them.
        Write("src/sub/c.dat", "c")
        Dim allSeen As New Concurrent.ConcurrentBag(Of String)
        ' Once c.dat is added, calling with no extensions takes it along with the .txt files.
        src.ParallelForEach(Sub(f) allSeen.Add(f.Name))
        Assert.Equal({"a.txt", "b.txt", "c.dat"}, allSeen.OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub IsolatedStorageDeleteDirectoryRecursive()
        Dim store As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForAssembly()
        Dim top As String = "systests_" & Guid.NewGuid().ToString("N")
        store.CreateDirectory(Path.Combine(top, "a", "b"))
        ' The created stream is disposed at once so that no open file holds the folder.
        store.CreateFile(Path.Combine(top, "a", "f.txt")).Dispose()
        ' A folder that still has contents cannot be deleted without the recursive flag.
        Assert.ThrowsAny(Of Exception)(Sub() store.DeleteDirectory(top, False))
        store.DeleteDirectory(top, True)
        Assert.False(store.DirectoryExists(top))
    End Sub

    <Fact>
    Public Sub ExtractFromStreamUnzipsInsideTheTargetOnly()
        Dim zip As New MemoryStream
        ' Setting IsStreamOwner to False leaves the memory stream open when the zip writer is
        ' disposed.
        Using zipOut As New ZipOutputStream(zip) With {.IsStreamOwner = False}
            ' "../evil.txt" would land in game, outside the target, while "img/../b.txt" resolves
            ' back inside it to content/b.txt.
            For Each entry In {({"readme.txt", "hello"}), ({"img/a.png", "png"}), ({"../evil.txt", "x"}), ({"img/../b.txt", "b"})}
                zipOut.PutNextEntry(New ZipEntry(entry(0)))
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(entry(1))
                zipOut.Write(bytes, 0, bytes.Length)
            Next
        End Using
        Dim target As String = Path.Combine(root, "game", "content")
        Dim input As New MemoryStream(zip.ToArray())
        ExtractFromStream(input, target)
        ' ExtractFromStream closes the input stream.
        Assert.False(input.CanRead)
        Assert.Equal("hello", File.ReadAllText(Path.Combine(target, "readme.txt")))
        Assert.Equal("png", File.ReadAllText(Path.Combine(target, "img", "a.png")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(target, "b.txt")))
        ' The entry that points outside the target is not written.
        Assert.False(File.Exists(Path.Combine(root, "game", "evil.txt")))

        ' Every start extracts again over the same folder.
        File.WriteAllText(Path.Combine(target, "readme.txt"), "changed")
        ' A second extraction into a folder that already exists overwrites the changed readme with
        ' the archive's copy.
        ExtractFromStream(New MemoryStream(zip.ToArray()), target)
        Assert.Equal("hello", File.ReadAllText(Path.Combine(target, "readme.txt")))
    End Sub

    <Fact>
    Public Sub NormalizedPathStaysRelative()
        ' Both slash kinds count as separators: "." and empty segments are dropped, "a/.." cancels
        ' out, and the result uses the platform's separator.
        Assert.Equal(Path.Combine("Games", "x", "b.png"), GetNomalizedPath("Games/./x//a/..\b.png"))
        ' A ".." with nothing left to cancel stays at the front, so the path remains relative.
        Assert.Equal(Path.Combine("..", "b"), GetNomalizedPath("a/../../b"))
    End Sub
End Class
