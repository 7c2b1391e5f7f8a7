Imports System.IO
Imports System.IO.Compression
Imports Ixteria.Foundation.IO
Imports Xunit

' The player keeps its game list, storage and log in module fields, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A DownloadedGames folder of its own for each test, set up as Program.Main sets it up.
''' </summary>
Friend Module Fixture
    ''' <summary>
    ''' samples/Lakeside in the repository.
    ''' </summary>
    Function SampleFolder() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(dir.FullName, "samples"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "samples", "Lakeside")
    End Function

    ''' <summary>
    ''' The sample game zipped as the build zips it.
    ''' </summary>
    Function SamplePackage() As MemoryStream
        Dim zipPath = Path.GetTempFileName()
        File.Delete(zipPath)
        ZipFile.CreateFromDirectory(SampleFolder(), zipPath)
        Dim result As New MemoryStream(File.ReadAllBytes(zipPath))
        File.Delete(zipPath)
        Return result
    End Function

    ''' <summary>
    ''' An empty games folder as the player's storage, with the player's log open.
    ''' </summary>
    Function NewGamesFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "ixteria-tests", Guid.NewGuid().ToString("N"), "DownloadedGames")
        Directory.CreateDirectory(dir)
        If Debuger Is Nothing Then Debuger = New DebugAssistant.LibDebug()
        g_fileStorage = New FileSystemGameDirectory(dir)
        g_gameList.Clear()
        Return dir
    End Function

    ''' <summary>
    ''' A package holding only its configuration, with this name.
    ''' </summary>
    Function ConfigurationOnlyPackage(gameName As String) As MemoryStream
        Dim result As New MemoryStream()
        Using archive As New ZipArchive(result, ZipArchiveMode.Create, True)
            Using writer As New StreamWriter(archive.CreateEntry("Configuration.xml").Open())
                writer.Write("<Game><Name>" & gameName & "</Name></Game>")
            End Using
        End Using
        Return result
    End Function

    Sub AddZip(dir As String, name As String, content As MemoryStream)
        File.WriteAllBytes(Path.Combine(dir, name), content.ToArray())
    End Sub

    ''' <summary>
    ''' Runs the action, answering each message box it shows; returns the last box's text (which
    ''' Mono's message box form keeps in msgbox_text).
    ''' </summary>
    Function AnswerMessageBox(action As Action, answer As System.Windows.Forms.DialogResult) As String
        Dim text As String = Nothing
        Using timer As New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each box In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).Where(Function(f) f.Modal).ToList()
                        text = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(box))
                        box.DialogResult = answer
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return text
    End Function
End Module
