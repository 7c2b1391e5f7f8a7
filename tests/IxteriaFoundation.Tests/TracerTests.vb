Imports System.Text
Imports Ixteria.Foundation.Diagnostics

Public Class TracerTests

    <Fact>
    Public Sub Tracer_KeepsTracedMessagesUntilRemoved()
        ' A fresh name each run keeps this tracer and its log file apart from other runs and
        ' tests.
        Dim name = "test-" & Guid.NewGuid().ToString("N")
        Dim t = Tracer.Add(name)
        ' Adding a name that already exists returns the same tracer, and the log file is the name
        ' followed by ".log.xml".
        Assert.Same(t, Tracer.Add(name))
        Assert.Equal(name & ".log.xml", t.LogFileName)

        t.TraceMessage("hello tracer")
        t.TraceMessage("explicit", "Caller", "Caller.vb", 7)

        ' GetData returns the log as UTF-8 text, with each entry written as "Key: value" lines.
        Dim text = Encoding.UTF8.GetString(t.GetData())
        Assert.Contains("Message: hello tracer", text)
        ' Without explicit caller details, Function is the method of the stack frame.
        Assert.Contains("Function: TraceMessage", text)
        Assert.Contains("Function: Caller", text)
        Assert.Contains("Source: Caller.vb", text)

        Dim removed As Tracer = Nothing
        ' Remove hands the removed tracer back through its second argument and drops it from Logs;
        ' the file itself stays and is deleted here.
        Assert.True(Tracer.Remove(name, removed))
        Assert.Same(t, removed)
        Assert.False(Tracer.Logs.ContainsKey(name))
        Ixteria.Common.Helper.ModuleHelper.FileStorage.DeleteFile(t.LogFileName)
    End Sub

    <Fact>
    Public Sub Tracer_ReadsTheLogItsFileHolds_AfterARestart()
        ' Each run of the game is a tracer on the same file; line ends come back from it as LF.
        Dim file = "test-" & Guid.NewGuid().ToString("N")
        ' The three tracers are named apart but share one file, so each new one reads what the
        ' earlier ones wrote.
        Tracer.Add(file & "-1", file).TraceMessage(String.Join(vbCrLf, Enumerable.Repeat("line", 500)))
        Tracer.Add(file & "-2", file).TraceMessage("second run")

        Dim third = Tracer.Add(file & "-3", file)
        ' The 500-line message is a single entry, so the third tracer finds two entries and the
        ' second is the later run's.
        Assert.Equal(2, third.Log.Count)
        Assert.StartsWith("Message: second run", third.Log(1).Item2)
        For Each run In {"-1", "-2", "-3"}
            Tracer.Remove(file & run)
        Next
        Ixteria.Common.Helper.ModuleHelper.FileStorage.DeleteFile(third.LogFileName)
    End Sub

End Class
