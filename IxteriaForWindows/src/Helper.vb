' Builds the list of installed games from g_fileStorage and holds globals shared across the app.
' GetGames tries each subfolder first, then each file, and makes a package from each name.
' g_fileStorage must be set before the call, as Main does.
Imports Ixteria.Foundation.IO
Imports Ixteria.Common.Helper
Imports Ixteria.Graphics.Precompiled
Imports Ixteria.Graphics
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.SysSettings
Imports Ixteria.Scripting
Imports Ixteria.Core.GamePackage
Module Helper
    Public Function GetGames() As List(Of GamePackageBase)
        Dim gameList As New List(Of GamePackageBase)
        Dim nameList = g_fileStorage.GetDirectories()
        For Each pkgname In nameList
            ' A name that fails to load is logged and skipped, so one broken package does not stop
            ' the scan.
            Try
                gameList.Add(New IxteriaGamePackage(pkgname, g_fileStorage))
            Catch ex As Exception
                Debuger.TraceListener.WriteLine(String.Format("{0}: {1}" & vbCrLf, Now.ToString, ex.Message, ex.StackTrace.ToString))
            End Try
        Next
        nameList = g_fileStorage.GetFiles()
        For Each pkgname In nameList
            Try
                ' Skipped when Contains with this predicate is true; it compares the file name
                ' without extension to each package's GameContentRoot ignoring case, e.g. Game.zip
                ' against game.
                If gameList.Contains(Function(item) item.GameContentRoot.ToLower = IO.Path.GetFileNameWithoutExtension(pkgname).ToLower) Then Continue For
                gameList.Add(New IxteriaGamePackage(pkgname, g_fileStorage))
            Catch ex As Exception
                Debuger.TraceListener.WriteLine(String.Format("{0}: {1}" & vbCrLf, Now.ToString, ex.Message, ex.StackTrace.ToString))
            End Try
        Next
        Return gameList
    End Function

    Public g_gamePkg As GamePackageBase
    Public g_fileStorage As GameDirectory

    Public Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As IntPtr, ByVal uExitCode As UInteger) As Boolean

    Public g_gameList As New List(Of GamePackageBase)
    ''' <summary>
    ''' Main fills this from the command-line arguments.
    ''' </summary>
    Public g_externalFiles As New List(Of String)
End Module
