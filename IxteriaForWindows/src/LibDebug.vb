Imports System.IO
Imports System.Net.Mail
Imports Ixteria.Foundation.Network

Namespace Global.DebugAssistant
    ''' <summary>
    ''' The program's own log. TraceListener appends to Trace.log in the current directory and is
    ''' shared by the UI, import and game threads; the crash handler mails Trace.log (and Data.log
    ''' where it exists) to the author and then deletes them.
    ''' </summary>
    Public Class LibDebug
        Public Const TraceLogFileName As String = "Trace.log"
        Public Const DataLogFileName As String = "Data.log"

        ''' <summary>
        ''' Mail settings read from the program's configuration at startup; Nothing while mailing is off.
        ''' </summary>
        Public Shared Property AuthorMail As Email

        Public TraceListener As TextWriter

        Public Sub New()
            TraceListener = TextWriter.Synchronized(New StreamWriter(TraceLogFileName, True) With {.AutoFlush = True})
        End Sub

        ''' <summary>
        ''' Sends the log files to mail.To and returns what Email.Send returns. The trace log is closed
        ''' first and every attachment released before this returns, so the caller can delete the files.
        ''' </summary>
        Public Function SendMailToAuthor(mail As Email) As Boolean
            TraceListener.Close()
            For Each fileName In {TraceLogFileName, DataLogFileName}
                If File.Exists(fileName) Then mail.Attachments.Add(New Attachment(fileName))
            Next
            Try
                Return mail.Send()
            Finally
                For Each a In mail.Attachments
                    a.Dispose()
                Next
                mail.Attachments.Clear()
            End Try
        End Function
    End Class
End Namespace
