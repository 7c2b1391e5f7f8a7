Imports System.Configuration
Imports System.IO
Imports System.Net.Mail
Imports Ixteria.Foundation.Network

' Mail goes to the local SMTP server that .ci/run starts (see App.config): the server files each message
' it takes in MailDir/new, where the test reads what arrived.
Public Class EmailTests

    Private Shared Function NewEmail(tag As String) As Email
        Return New Email With {
            .SmtpAddress = ConfigurationManager.AppSettings("SmtpAddress"),
            .SmtpUserName = "player@localhost",
            .To = New MailAddress("author@localhost"),
            .Subject = "Report " & tag,
            .Body = "Body " & tag}
    End Function

    <Fact>
    Public Sub Send_DeliversMessageWithAttachmentAndCC()
        Dim tag = Guid.NewGuid().ToString("N")
        Dim fileName = Path.Combine(Path.GetTempPath(), tag & ".log")
        File.WriteAllText(fileName, "Trace " & tag)
        Dim mail = NewEmail(tag)
        mail.CC.Add(New MailAddress("helper@localhost"))
        Using a As New Attachment(fileName)
            mail.Attachments.Add(a)
            Assert.True(mail.Send())
        End Using
        File.Delete(fileName)

        Dim arrived = Directory.GetFiles(Path.Combine(ConfigurationManager.AppSettings("MailDir"), "new")).
            Select(Function(f) File.ReadAllText(f)).Where(Function(t) t.Contains("Subject: Report " & tag)).ToList()
        Assert.Single(arrived)
        Dim text = arrived(0)
        Assert.Contains("From: ""player"" <player@localhost>", text)
        Assert.Contains("Cc: helper@localhost", text)
        ' The server lists the envelope recipients: the CC is sent to as well.
        Assert.Contains("X-RcptTo: author@localhost, helper@localhost", text)
        Assert.Contains("X-Priority: 1", text)
        Assert.Contains(tag & ".log", text)
        Assert.Contains(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("Trace " & tag)), text)
    End Sub

    <Fact>
    Public Sub Send_ReturnsFalseOnFailure()
        ' No server listens at a host under the reserved .invalid domain.
        Dim mail = NewEmail("unsent")
        mail.SmtpAddress = "nosuchhost.invalid"
        Assert.False(mail.Send())
        ' A sender that is no e-mail address and a missing recipient fail before any server is asked.
        mail = NewEmail("unsent")
        mail.SmtpUserName = "player"
        Assert.False(mail.Send())
        mail = NewEmail("unsent")
        mail.To = Nothing
        Assert.False(mail.Send())
    End Sub

End Class
