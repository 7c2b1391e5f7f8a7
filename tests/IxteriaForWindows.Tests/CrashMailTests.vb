Imports System.Configuration
Imports System.IO
Imports System.Net.Mail
Imports DebugAssistant
Imports Ixteria.Foundation.Network
Imports Xunit

''' <summary>
''' The crash report: the player's log mailed through the local SMTP server that .ci/run starts (see
''' App.config), after which the crash handler deletes the log.
''' </summary>
Public Class CrashMailTests

    <Fact>
    Public Sub SendMailToAuthor_MailsTheLogs_AndReleasesThem()
        Dim tag = Guid.NewGuid().ToString("N")
        If Debuger Is Nothing Then Debuger = New LibDebug()
        Debuger.TraceListener.WriteLine("Crash " & tag)
        File.WriteAllText(LibDebug.DataLogFileName, "Data " & tag)
        Dim mail As New Email With {
            .SmtpAddress = ConfigurationManager.AppSettings("SmtpAddress"),
            .SmtpUserName = "player@localhost",
            .To = New MailAddress("author@localhost"),
            .Subject = "Crash " & tag}

        Assert.True(Debuger.SendMailToAuthor(mail))
        ' The log is closed: the next test opens a new one.
        Debuger = Nothing
        Dim logs = {LibDebug.TraceLogFileName, LibDebug.DataLogFileName}
        Dim contents = logs.Select(Function(name) File.ReadAllBytes(name)).ToList()
        Assert.Contains("Crash " & tag, System.Text.Encoding.UTF8.GetString(contents(0)))

        ' Both files are released, as Kill on Windows needs, and then deleted as the crash handler does.
        For Each name In logs
            File.Open(name, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
            File.Delete(name)
        Next

        ' Each log arrived whole, as a base64 attachment under its name.
        Dim text = Directory.GetFiles(Path.Combine(ConfigurationManager.AppSettings("MailDir"), "new")).
            Select(Function(f) File.ReadAllText(f)).Single(Function(t) t.Contains("Subject: Crash " & tag)).
            Replace(vbLf, "").Replace(vbCr, "")
        For i = 0 To 1
            Assert.Contains("filename=" & logs(i), text)
            Assert.Contains(Convert.ToBase64String(contents(i)), text)
        Next
    End Sub

End Class
