Imports System.IO

Namespace IO
''' <summary>
''' Storage rooted at PhysicalPath and addressed by relative paths. Create and delete calls report
''' failure by returning False rather than throwing.
''' </summary>
Public MustInherit Class GameDirectory

    ''' <summary>
    ''' The root path of this game directory.
    ''' </summary>
    ''' <returns></returns>
    Public Property PhysicalPath() As String

    ''' <summary>
    ''' Get all files directory under the root of this game directory.
    ''' </summary>
    ''' <returns></returns>
    Public MustOverride Function GetFiles() As List(Of String)

    ''' <summary>
    ''' Get all files under a ralative path.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public MustOverride Function GetFiles(relativePath As String) As List(Of String)

    ''' <summary>
    ''' Get all directories under the root of the game directory.
    ''' </summary>
    ''' <returns></returns>
    Public MustOverride Function GetDirectories() As List(Of String)

    ''' <summary>
    ''' Get all directories under a ralative path.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public MustOverride Function GetDirectories(relativePath As String) As List(Of String)

    ''' <summary>
    ''' Open a file stream from the given relative path.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <param name="mode"></param>
    ''' <param name="fileAccess"></param>
    ''' <returns></returns>
    Public MustOverride Function OpenFile(relativePath As String, mode As FileMode, Optional fileAccess As FileAccess = FileAccess.ReadWrite) As Stream


    ''' <summary>
    ''' Create directory.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public MustOverride Function CreateDirectory(relativePath As String) As Boolean

    ''' <summary>
    ''' Delete File.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public MustOverride Function DeleteFile(relativePath As String) As Boolean
    ''' <summary>
    ''' Returns False when the delete fails. The file system implementation fails on a directory
    ''' with contents unless recursive is True.
    ''' </summary>
    Public MustOverride Function DeleteDirectory(relativePath As String, Optional recursive As Boolean = False) As Boolean

    ''' <summary>
    ''' Check if a specified file exists.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public MustOverride Function FileExists(relativePath As String) As Boolean

    ''' <summary>
    ''' Check if a specified directory exists.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <returns></returns>
    Public MustOverride Function DirectoryExists(relativePath As String) As Boolean
End Class
End Namespace
