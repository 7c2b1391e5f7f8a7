Imports System.Text
Imports Ixteria.Foundation.Diagnostics

Public Class TracerTests

    <Fact>
    Public Sub Tracer_KeepsTracedMessagesUntilRemoved()
        Dim name = "test-" & Guid.NewGuid().ToString("N")
        Dim t = Tracer.Add(name)
        Assert.Same(t, Tracer.Add(name))
        Assert.Equal(name & ".log.xml", t.LogFileName)

        t.TraceMessage("hello tracer")
        t.TraceMessage("explicit", "Caller", "Caller.vb", 7)

        Dim text = Encoding.UTF8.GetString(t.GetData())
        Assert.Contains("Message: hello tracer", text)
        ' Without explicit caller details, Function is the method of the stack frame.
        Assert.Contains("Function: TraceMessage", text)
        Assert.Contains("Function: Caller", text)
        Assert.Contains("Source: Caller.vb", text)

        Dim removed As Tracer = Nothing
        Assert.True(Tracer.Remove(name, removed))
        Assert.Same(t, removed)
        Assert.False(Tracer.Logs.ContainsKey(name))
        Ixteria.Common.Helper.ModuleHelper.FileStorage.DeleteFile(t.LogFileName)
    End Sub

End Class
