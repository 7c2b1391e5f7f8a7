Imports System.IO
Imports Ixteria.Common.Helper.ModuleIO
Imports Ixteria.Common.Helper.ModuleHelper
Imports Ixteria.Foundation.IO

Module Program
    Sub Main(ByVal ParamArray args() As String)
        Try
            Debuger = New DebugAssistant.LibDebug()
            ' Downloaded games sit in a DownloadedGames folder beside the program.
            g_fileStorage = New FileSystemGameDirectory(Path.Combine(My.Application.Info.DirectoryPath, "DownloadedGames"))
            g_fileStorage.CreateDirectory(String.Empty)
            Dim dir As New DirectoryInfo(My.Application.Info.DirectoryPath)
            For Each fi In dir.GetFiles("*.zip")
                ' Each zip beside the program unpacks into a sibling folder named after it, e.g.
                ' game.zip into game.
                ' One that fails is logged and skipped, so the other zips and the command line still
                ' are taken.
                Try
                    ExtractFromStream(fi.OpenRead, Path.Combine(dir.FullName, Path.GetFileNameWithoutExtension(fi.Name)))
                Catch ex As Exception
                    Debuger.TraceListener.WriteLine(String.Format("{0}: {1}" & vbCrLf, Now.ToString, ex.Message))
                End Try
            Next
            g_externalFiles = GetCommandLineArgs(args)
        Catch ex As Exception
            If Debuger IsNot Nothing Then Debuger.TraceListener.WriteLine(String.Format("{0}: {1}" & vbCrLf, Now.ToString, ex.Message))
        End Try
    End Sub
End Module
