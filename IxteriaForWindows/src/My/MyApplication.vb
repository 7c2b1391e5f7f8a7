' Reads the executable's app settings at startup to decide whether unhandled errors are mailed,
' and builds the SMTP mail target when they are. It then hands the command line to Program.Main.
' The unhandled-exception handler relies on that same shared flag and mail object.
Imports System.Configuration
Imports DebugAssistant
Imports Ixteria.Foundation.Network

Namespace My
    Partial Friend Class MyApplication
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup

            ' Any failure below, such as a missing key or a non-Boolean value, skips only the
            ' failing statement, so the flag keeps its default False and Program.Main is still
            ' reached.
            On Error Resume Next

            Dim ConfigFilePath As String, ExeConfig As System.Configuration.Configuration
            ' OpenExeConfiguration takes the executable path and reads its matching .config file.
            ConfigFilePath = System.IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".exe")
            ExeConfig = ConfigurationManager.OpenExeConfiguration(ConfigFilePath)

            With ExeConfig.AppSettings
                Settings.SendErrorMessageByMail = CBool(.Settings("SendErrorMessageByMail").Value)
            End With
            If Settings.SendErrorMessageByMail Then
                LibDebug.AuthorMail = New Email
                With LibDebug.AuthorMail
                    .SmtpAddress = ExeConfig.AppSettings.Settings("SmtpAddress").Value
                    .SmtpUserName = ExeConfig.AppSettings.Settings("SmtpUserName").Value
                    .SmtpPassword = ExeConfig.AppSettings.Settings("SmtpPassword").Value
                    .To = New System.Net.Mail.MailAddress(ExeConfig.AppSettings.Settings("MailTo").Value)
                End With
            End If

            Program.Main(e.CommandLine.ToArray())

        End Sub

        Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            Debuger.TraceListener.WriteLine("{0}" & vbCrLf & "{1}.",
                                            e.Exception.Message, e.Exception.StackTrace.ToString)
            If Settings.SendErrorMessageByMail Then
                Debuger.SendMailToAuthor(LibDebug.AuthorMail)
                ' The logs are deleted only after the mail call, and only when mailing is enabled.
                If IO.File.Exists("Data.log") = True Then Kill("Data.log")
                If IO.File.Exists("Trace.log") = True Then Kill("Trace.log")
            End If
            ' The application ends rather than continuing after the exception.
            e.ExitApplication = True
        End Sub

    End Class
End Namespace
