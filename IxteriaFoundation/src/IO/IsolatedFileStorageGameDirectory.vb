' Implements the game directory on top of .NET isolated storage, so files live in a per-user store
' rather than at a physical path. Each instance holds one store object, either fetched from
' GetIsolatedStorageFile or passed in, and every member hands relativePath straight to that store.
' Create and delete failures come back as False instead of exceptions, existence checks and
' listings pass through unchanged, and OpenFile retries before it lets an exception escape.
Imports System.IO.IsolatedStorage
Imports System.IO

Namespace IO
Public Class IsolatedFileStorageGameDirectory
    Inherits GameDirectory

    ''' <summary>
    ''' Isloated File Storage.
    ''' </summary>
    Private Property IsolatedStorageFile As IsolatedStorageFile


    ''' <param name="path">Must not end with / or \</param>
    Public Sub New(Optional path As String = "")
        PhysicalPath = path
        ' A new instance has no store yet, so this branch always runs and fetches the user store
        ' for the assembly.
        If IsolatedStorageFile Is Nothing Then
            IsolatedStorageFile = IsolatedFileStorageGameDirectory.GetIsolatedStorageFile
        End If
    End Sub

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="path">Must not end with / or \</param>
    ''' <param name="ifs"></param>
    Public Sub New(path As String, ifs As IsolatedStorageFile)
        PhysicalPath = path
        ' Lets several directories share one store object supplied by the caller instead of
        ' fetching their own.
        IsolatedStorageFile = ifs
    End Sub

    Public Overrides Function CreateDirectory(relativePath As String) As Boolean
        Try
            ' Only one trailing separator is removed, so "saves/" becomes "saves" but "saves//"
            ' becomes "saves/".
            If relativePath.EndsWith("\") Or relativePath.EndsWith("/") Then
                relativePath = relativePath.Substring(0, relativePath.Length - 1)
            End If
            IsolatedStorageFile.CreateDirectory(relativePath)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Overrides Function DeleteDirectory(relativePath As String, Optional recursive As Boolean = False) As Boolean
        Try
            IsolatedStorageFile.DeleteDirectory(relativePath, recursive)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Overrides Function DeleteFile(relativePath As String) As Boolean
        Try
            IsolatedStorageFile.DeleteFile(relativePath)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Overrides Function DirectoryExists(relativePath As String) As Boolean
        Return IsolatedStorageFile.DirectoryExists(relativePath)
    End Function

    Public Overrides Function FileExists(relativePath As String) As Boolean
        Return IsolatedStorageFile.FileExists(relativePath)
    End Function

    Public Overrides Function GetDirectories() As List(Of String)
        Return IsolatedStorageFile.GetDirectoryNames.ToList
    End Function

    Public Overrides Function GetDirectories(relativePath As String) As List(Of String)
        ' Appending "*.*" turns the folder into a search pattern, e.g. "maps" becomes "maps\*.*"
        ' on Windows, and the store returns the names that match it.
        Return IsolatedStorageFile.GetDirectoryNames(Path.Combine(relativePath, "*.*")).ToList
    End Function

    Public Overrides Function GetFiles() As List(Of String)
        Return IsolatedStorageFile.GetFileNames.ToList
    End Function

    Public Overrides Function GetFiles(relativePath As String) As List(Of String)
        Return IsolatedStorageFile.GetFileNames(Path.Combine(relativePath, "*.*")).ToList
    End Function

    ''' <summary>
    ''' Open file. Retries up to 10 times if opening fails.
    ''' </summary>
    ''' <param name="relativePath"></param>
    ''' <param name="mode"></param>
    ''' <param name="fileAccess"></param>
    ''' <returns></returns>
    Public Overrides Function OpenFile(relativePath As String, mode As FileMode, Optional fileAccess As FileAccess = System.IO.FileAccess.ReadWrite) As System.IO.Stream
        Dim lastException As Exception = Nothing

        ' The range 0 To 10 gives eleven attempts with no pause between them; the first success
        ' returns the stream, opened with FileShare.Read so others may still read the file.
        For i = 0 To 10
            Try
                Return IsolatedStorageFile.OpenFile(relativePath, mode, fileAccess, FileShare.Read)
            Catch ex As Exception
                lastException = ex
                Continue For
            End Try
        Next i
        ' Reached only after every attempt has failed, so the caller sees the error from the final
        ' try.
        Throw lastException
    End Function

    'UAC permission issue workaround.
    Public Shared Function GetIsolatedStorageFile() As IsolatedStorageFile
        Return IsolatedStorageFile.GetUserStoreForAssembly
    End Function
End Class
End Namespace
