Imports System.Runtime.InteropServices.Marshal
Imports System.IO

Namespace System.IO.IsolatedStorage
Public Module Extension
    ''' <summary>
    ''' Deletes the specified directory and, if indicated, any subdirectories and files in the directory. 
    ''' </summary>
    ''' <param name="dirName">The directory name to delete.</param>
    ''' <param name="recursive">true to delete this directory, its subdirectories, and all files; false to delete this directory only. </param>
    ''' <exception cref="IsolatedStorageException">The directory specified by dirName does not exist.-or- dirName is invalid. </exception>
    ''' <exception cref="DirectoryNotFoundException">The directory does not exist. </exception>
    <System.Runtime.CompilerServices.Extension>
    Public Sub DeleteDirectory([Me] As IsolatedStorageFile, dirName$, recursive As Boolean)
        ' common case: not recursive (since the target dirs SHOULD be empty)
        If True <> recursive Then
            ' Without recursion the directory must already be empty.
            [Me].DeleteDirectory(dirName)
            Return
        End If

        ' special case: recursive delete
        Dim dirStack As New Stack(Of String)()
        Dim deleteStack As New Stack(Of String)()
        dirStack.Push(dirName)
        Do While dirStack.Count > 0
            Dim topDir$ = dirStack.Pop
            ' Names come back relative to topDir, so each one is combined with topDir again before
            ' use.
            Dim fileNames$() = [Me].GetFileNames(Path.Combine(topDir, "*.*"))
            Dim dirNames$() = [Me].GetDirectoryNames(Path.Combine(topDir, "*.*"))

            ' delete all the files
            For Each fileName$ In fileNames
                [Me].DeleteFile(Path.Combine(topDir, fileName))
            Next fileName

            ' this dir is deleted after its subdirectories
            deleteStack.Push(topDir)

            ' look at each of its subdirectories
            For Each subDirName$ In dirNames
                dirStack.Push(Path.Combine(topDir, subDirName))
            Next subDirName
        Loop

        ' delete the directories, deepest first
        Do While deleteStack.Count > 0
            [Me].DeleteDirectory(deleteStack.Pop)
        Loop
    End Sub
End Module
End Namespace

Namespace System.IO
Public Module Extension
    <System.Runtime.CompilerServices.Extension()>
    Public Sub CopyTo(di As DirectoryInfo, dst$, Optional isOverwrite As Boolean = False)
        ' With isOverwrite False, an existing file at the destination makes the copy throw.
        My.Computer.FileSystem.CopyDirectory(di.FullName, dst, isOverwrite)
    End Sub

#Region "Md5"
    ''' <summary>
    ''' 获取输入流的MD5值
    ''' </summary>
    Public Function GetStreamMd5Hash(inputStream As System.IO.Stream) As String
        Dim md5Value() As Byte
        Dim tmp$ = ""
        Dim data$ = ""

        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Try
            md5Value = md5.ComputeHash(inputStream)
            inputStream.Close()
            data = BitConverter.ToString(md5Value)
            data = data.Replace("-", "")
            tmp = data
        Catch ex As Exception
            Throw ex
        End Try
        Return tmp
    End Function
#End Region

#Region "DirectoryInfo"

    <System.Runtime.CompilerServices.Extension()>
    Public Sub CopyTo(ByRef [Me] As DirectoryInfo, dst$)
        Dim SrcDir = [Me]
        Dim dstInfo As New DirectoryInfo(dst)
        ' Copying a directory onto itself is skipped. The comparison is an ordinal string match on
        ' full paths.
        If SrcDir.FullName = dstInfo.FullName Then Return
        If Not dstInfo.Exists Then dstInfo.Create()
        Dim Files As FileInfo() = SrcDir.GetFiles  '获取所有文件的信息

        For Each Item As FileInfo In Files '循环遍历所有文件或子文件夹
            ' Existing files with the same name are always overwritten.
            Item.CopyTo(IO.Path.Combine(dstInfo.FullName, Item.Name), True)     'true代表能够覆盖现有同名的文件
        Next

        Dim DirArr As DirectoryInfo() = SrcDir.GetDirectories '获取文件夹下面的所有文件夹信息
        Dim subDirPath$
        For Each eachDir As DirectoryInfo In DirArr
            subDirPath = IO.Path.Combine(dstInfo.FullName, eachDir.Name)

            '利用递归调用（或者应用文件流处理机制）将所有文件夹进行循环的遍历和判断
            CopyTo(eachDir, subDirPath)
        Next
    End Sub
#End Region

#Region "FileInfo"

#Region "Md5"
    ''' <summary>
    ''' 获取文件的MD5哈希值
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetMd5Hash(ByVal [Me] As FileInfo) As String
        Dim md5Value() As Byte
        Dim FilePath = [Me].FullName
        Dim tmp$ = ""
        Dim data$ = ""
        Dim fs As FileStream = Nothing

        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Try
            ' Quotes are stripped so a quoted path still opens. FileShare.ReadWrite lets a file
            ' that another process holds open for writing still be read.
            fs = New FileStream(FilePath.Replace("""", ""), FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)

            md5Value = md5.ComputeHash(fs)
            fs.Close()
            data = BitConverter.ToString(md5Value)
            data = data.Replace("-", "")
            tmp = data
        Catch ex As Exception
            Throw ex
        End Try
        Return tmp
    End Function
#End Region

#Region "Wrapper"
    ''' <summary>
    ''' 并行枚举目录及其子目录的所有文件
    ''' </summary>
    ''' <param name="exts">需要附加上点号</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ParallelForEach([Me] As DirectoryInfo, act As Action(Of FileInfo), ParamArray exts$())
        ' act runs in parallel within one directory and must tolerate concurrent calls.
        ' Subdirectories are handled one after another, each after the parent's files finish. A
        ' file matching two extensions is processed twice. With no extensions every file is
        ' taken, as in ForEach.
        If Not [Me].Exists Then Return
        Dim list As New List(Of FileInfo)
        For Each ext$ In If(exts.Length > 0, exts, {""})
            list.AddRange([Me].EnumerateFiles("*" + ext))
        Next

        Call Parallel.ForEach(list, act)

        For Each dir As DirectoryInfo In [Me].GetDirectories
            Call ParallelForEach(dir, act, exts)
        Next
    End Sub

    ''' <summary>
    ''' 枚举目录及其子目录的所有文件
    ''' </summary>
    ''' <param name="act">对所枚举的文件进行操作的陈述</param>
    ''' <param name="exts">需要附加上点号</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ForEach([Me] As DirectoryInfo, act As Action(Of FileInfo), ParamArray exts$())
        If Not [Me].Exists Then Return
        Dim Dirs As DirectoryInfo()
        Dim files As New List(Of FileInfo)

        ' With no extensions every file is taken. Otherwise each entry is used as "*" plus the
        ' extension, for example ".txt" becomes "*.txt".
        If exts.Length > 0 Then
            For Each fileExtension As String In exts
                files.AddRange([Me].EnumerateFiles("*" + fileExtension))
            Next
        Else
            files.AddRange([Me].EnumerateFiles)
        End If

        For Each file As FileInfo In files
            act(file)
        Next

        Dirs = [Me].GetDirectories
        For Each dir As DirectoryInfo In Dirs
            Call ForEach(dir, act, exts)
        Next
    End Sub
#End Region
#End Region

End Module
End Namespace
