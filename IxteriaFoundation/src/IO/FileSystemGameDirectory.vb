Imports Ixteria.Common.Helper
Imports System.IO

Namespace IO
''' <summary>
''' Wraps a directory on the local disk. Relative paths are combined with PhysicalPath; an absolute
''' relativePath replaces the root entirely in Path.Combine.
''' </summary>
Public Class FileSystemGameDirectory
    Inherits GameDirectory

    ''' <summary>
    ''' Physical Direcotry Info.
    ''' </summary>
    Private Property PhysicalDirectoryInfo As DirectoryInfo

    ''' <param name="path">Physical path to the directory</param>
    Public Sub New(path As String)
        PhysicalPath = path
        ' Captured once here, so the parameterless GetFiles and GetDirectories keep listing this
        ' path even if PhysicalPath is changed later.
        PhysicalDirectoryInfo = New DirectoryInfo(path)
    End Sub

    ''' <summary>
    ''' PhysicalPath combined with relativePath as Windows reads it: "\" separates names, and a name that
    ''' doesn't exist as written matches an existing one that differs only in case.
    ''' </summary>
    Private Function Combine(relativePath As String) As String
        Dim result As String = Path.Combine(PhysicalPath, relativePath.Replace("\"c, Path.DirectorySeparatorChar))
        If File.Exists(result) OrElse Directory.Exists(result) OrElse Path.IsPathRooted(relativePath) Then Return result
        result = PhysicalPath
        For Each part As String In relativePath.Split("\"c, "/"c).Where(Function(p) p <> "")
            Dim entry As String = Path.Combine(result, part)
            If Directory.Exists(result) AndAlso Not (File.Exists(entry) OrElse Directory.Exists(entry)) Then
                entry = If(Directory.EnumerateFileSystemEntries(result).FirstOrDefault(Function(e) String.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase)), entry)
            End If
            result = entry
        Next
        Return result
    End Function

    ''' <summary>
    ''' Create Directory.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public Overrides Function CreateDirectory(relativePath As String) As Boolean
        Try
            Dim info As New DirectoryInfo(Combine(relativePath))
            ' Creating a directory that already exists does nothing, so this still returns True.
            info.Create()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delete Directory.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <param name="recursive"></param>
    ''' <returns></returns>
    Public Overrides Function DeleteDirectory(relativePath As String, Optional recursive As Boolean = False) As Boolean
        Dim info As New DirectoryInfo(Combine(relativePath))
        Try
            ' With recursive False, a directory that still has contents throws and the call
            ' returns False.
            info.Delete(recursive)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delete File.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public Overrides Function DeleteFile(relativePath As String) As Boolean
        Dim info As New FileInfo(Combine(relativePath))
        Try
            ' Deleting a file that does not exist does not throw, so a missing file also returns
            ' True.
            info.Delete()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Check if a specified directory exists.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public Overrides Function DirectoryExists(relativePath As String) As Boolean
        Dim info As New DirectoryInfo(Combine(relativePath))
        Return info.Exists
    End Function

    ''' <summary>
    ''' Check if a specified file exists.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public Overrides Function FileExists(relativePath As String) As Boolean
        Dim info As New FileInfo(Combine(relativePath))
        Return info.Exists
    End Function

    ''' <summary>
    ''' Get all directories at the root.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetDirectories() As System.Collections.Generic.List(Of String)
        Return PhysicalDirectoryInfo.GetDirectories.Select(Function(item) item.Name).ToList
    End Function

    ''' <summary>
    ''' Get all directories under the specified relative path.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public Overrides Function GetDirectories(relativePath As String) As System.Collections.Generic.List(Of String)

        Dim info As New DirectoryInfo(Combine(relativePath))
        ' A missing directory throws rather than returning an empty list.
        Return info.GetDirectories.Select(Function(item) item.Name).ToList
    End Function

    ''' <summary>
    ''' Get all files at the root.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetFiles() As System.Collections.Generic.List(Of String)
        Return PhysicalDirectoryInfo.GetFiles.Select(Function(item) item.Name).ToList
    End Function

    ''' <summary>
    ''' Get all files under the specified relative path.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public Overrides Function GetFiles(relativePath As String) As System.Collections.Generic.List(Of String)
        Dim info As New DirectoryInfo(Combine(relativePath))
        Return info.GetFiles.Select(Function(item) item.Name).ToList
    End Function

    ''' <summary>
    ''' Open a file stream with the intending relative path.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <param name="mode"></param>
    ''' <param name="fileAccess"></param>
    ''' <returns></returns>
    Public Overrides Function OpenFile(relativePath As String, mode As FileMode, Optional fileAccess As FileAccess = System.IO.FileAccess.ReadWrite) As System.IO.Stream
        Dim info As New FileInfo(Combine(relativePath))
        ' Errors propagate here, unlike the create and delete methods. FileShare.Read lets others
        ' read but not write while the stream is open; the caller owns the stream and must dispose
        ' it.
        Return info.Open(mode, fileAccess, FileShare.Read)
    End Function
End Class
End Namespace
