' Sends one plain-text UTF-8 mail through an SMTP server using name and password credentials. Send
' builds the sender from SmtpUserName when From is unset, copies the attachments and CC addresses
' onto a new message, and reports the outcome as True or False.
Imports System.Net.Mail

Namespace Network
Public Class Email
    Public Property SmtpUserName As String = ""
    Public Property SmtpPassword As String = ""
    Public Property SmtpAddress As String = ""
    Public Property From As MailAddress
    Public Property [To] As MailAddress
    Public Property CC As MailAddressCollection = New MailAddressCollection
    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public Property Attachments As New List(Of Attachment)

    Public Function Send(Optional priority As MailPriority = MailPriority.High) As Boolean
        Try
            If From Is Nothing Then
                ' SmtpUserName must be a valid address here; an empty or malformed one makes
                ' MailAddress throw, and Send turns that into False.
                From = New System.Net.Mail.MailAddress(SmtpUserName, SmtpUserName.GetLeft("@"))
            End If
            ' The client is disposed after the send, which closes its connection to the server.
            Using client As New System.Net.Mail.SmtpClient(SmtpAddress)
            With client
                ' Default credentials are turned off so the server sees SmtpUserName and
                ' SmtpPassword instead.
                .UseDefaultCredentials = False
                .Credentials = New System.Net.NetworkCredential(SmtpUserName, SmtpPassword)
                .DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                ' Without a recipient nothing is sent and False is returned.
                If Not (From Is Nothing Or [To] Is Nothing) Then
                    Dim message As New System.Net.Mail.MailMessage(From, [To])
                    With message
                        .BodyEncoding = System.Text.Encoding.UTF8
                        .IsBodyHtml = False
                        .Body = Body
                        .Subject = Subject
                        .Priority = priority
                        For Each attachment As Attachment In Attachments
                            .Attachments.Add(attachment)
                        Next
                        For Each address As MailAddress In CC
                            .CC.Add(address)
                        Next
                    End With
                    .Send(message)
                    Return True
                Else
                    Return False
                End If
            End With
            End Using
        Catch ex As Exception
            ' Every failure, from address parsing to delivery, returns False, so callers can't
            ' tell the causes apart.
            Return False
        End Try
    End Function
End Class
End Namespace
