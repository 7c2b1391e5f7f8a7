' Wraps a System.Speech SpeechSynthesizer to speak text aloud, or render it to a wave file and
' hand back the audio as bytes. Each instance owns one synthesizer, takes a snapshot of the
' installed voices when it is built, and builds a fixed list of output formats. Every speak method
' first checks that the named voice is in that snapshot, then selects it and maps a PromptRate
' through Rates. It then sends output to the default device or to FileName. Async calls set
' AsyncCall so the completion handler knows to collect the wave file into Result and delete it.
' The Begin methods instead run a fresh instance through a delegate's BeginInvoke, passing the
' arguments as an object array.
Imports System.Speech.Synthesis
Imports System.Speech.AudioFormat
Imports System.Collections.ObjectModel
Imports System.IO

Namespace System.Speech
    Public Class TTSWaveSpeaker

        ''' <summary>
        ''' WithEvents wires this synthesizer's SpeakCompleted to tts_SpeakCompleted; TTSEngine
        ''' exposes the same object to callers.
        ''' </summary>
        Protected Friend WithEvents tts As SpeechSynthesizer
        Public Event SpeakCompeleted(sender As Object, e As SpeakCompletedEventArgs)
        ''' <summary>
        ''' Filled once in the constructor; voices installed later are not seen.
        ''' </summary>
        Private m_InstalledVoices As ReadOnlyCollection(Of InstalledVoice)
        Private m_Formats As ReadOnlyCollection(Of SpeechAudioFormatInfo)

        Public ReadOnly Property TTSEngine As SpeechSynthesizer
            Get
                Return tts
            End Get
        End Property

        Public ReadOnly Property InstalledVoices As ReadOnlyCollection(Of InstalledVoice)
            Get
                Return m_InstalledVoices
            End Get
        End Property

        Public ReadOnly Property Formats As ReadOnlyCollection(Of SpeechAudioFormatInfo)
            Get
                Return m_Formats
            End Get
        End Property


        ''' <summary>
        ''' Set by every speak method before it starts; the completion handler reads it to decide
        ''' whether to collect the file.
        ''' </summary>
        Public Property AsyncCall As Boolean = False

        ''' <summary>
        ''' Target wave path for the file methods. Speak and SpeakAsync clear it, so a later
        ''' completion does not try to read a file.
        ''' </summary>
        Public Property FileName As String = ""

        ''' <summary>
        ''' Holds the wave bytes after SpeakToFile, or after the handler finishes an async file
        ''' call.
        ''' </summary>
        Public Property Result As Byte()

        ''' <summary>
        ''' SpeechSynthesizer.Rate (-10..10) for each PromptRate, in the enum's order: NotSet, ExtraFast,
        ''' Fast, Medium, Slow, ExtraSlow.
        ''' </summary>
        Private Shared ReadOnly Rates As Integer() = {0, 10, 5, 0, -5, -10}

        Public Sub New()
            tts = New SpeechSynthesizer

            m_InstalledVoices = tts.GetInstalledVoices()

            m_Formats = GetAllFormats()

        End Sub

        ''' <summary>
        ''' The Begin methods use this constructor to carry the caller's FileName into a new
        ''' instance.
        ''' </summary>
        Public Sub New(fn As String)
            tts = New SpeechSynthesizer

            m_InstalledVoices = tts.GetInstalledVoices()

            m_Formats = GetAllFormats()

            FileName = fn
        End Sub

        Public Function GetVoiceByCulture(ci As Globalization.CultureInfo) As String
            For Each iv As InstalledVoice In InstalledVoices
                ' Compared by LCID, so "zh-CN" matches only voices of exactly that culture, not
                ' neutral "zh". The first match wins, and an empty string is returned when none
                ' matches.
                If iv.VoiceInfo.Culture.LCID = ci.LCID Then
                    Return iv.VoiceInfo.Name
                End If
            Next
            Return ""
        End Function

        Public Function GetVoiceByName(keyword As String, Optional predicate As Func(Of String, String, Boolean) = Nothing) As String
            If predicate Is Nothing Then
                ' The default match is a case-sensitive substring test: keyword "Desk" matches any
                ' voice name containing "Desk".
                predicate = Function(name As String, key As String) name.Contains(key)
            End If
            Dim enm = Linq.Enumerable.Where(m_InstalledVoices, Function(iv) predicate(iv.VoiceInfo.Name, keyword))
            If enm.Count > 0 Then
                Return enm.First.VoiceInfo.Name
            ElseIf m_InstalledVoices.Count > 0 Then
                'If voice not found, select first one
                Return m_InstalledVoices.First.VoiceInfo.Name
            Else 'If the device with no voice installed
                Return ""
            End If
        End Function
#Region "Speak"
        Public Function Speak(txt As String) As Boolean
            ' Uses the first zh-CN voice, rate NotSet (0), and Formats(0), which is 16384 Hz,
            ' 8-bit, mono.
            Return Speak(txt, GetVoiceByCulture(New Globalization.CultureInfo("zh-CN")), PromptRate.NotSet, Formats(0))
        End Function

        Public Function SpeakAsync(txt As String) As Boolean
            Return SpeakAsync(txt, GetVoiceByCulture(New Globalization.CultureInfo("zh-CN")), PromptRate.NotSet, Formats(0))
        End Function

        Public Function Speak(txt As String, keyword As String) As Boolean
            Return Speak(txt, GetVoiceByName(keyword), PromptRate.NotSet, Formats(0))
        End Function

        Public Function SpeakAsync(txt As String, keyword As String) As Boolean
            Return SpeakAsync(txt, GetVoiceByName(keyword), PromptRate.NotSet, Formats(0))
        End Function

        ''' <summary>
        ''' Blocks until the text is spoken. Returns False without speaking when voice is not an
        ''' exact name from the snapshot.
        ''' </summary>
        Public Function Speak(txt As String, voice As String, rate As PromptRate, fmt As SpeechAudioFormatInfo) As Boolean

            Try
                Me.AsyncCall = False
                Dim enm = Linq.Enumerable.Where(m_InstalledVoices, Function(iv) iv.VoiceInfo.Name = voice)
                If enm.Count > 0 Then
                    Me.FileName = ""
                    tts.SelectVoice(voice)
                    ' The enum's integer value indexes Rates, so PromptRate.Slow gives -5.
                    tts.Rate = Rates(rate)
                    tts.SetOutputToDefaultAudioDevice()
                    tts.Speak(txt)
                    tts.SpeakAsyncCancelAll()
                    ' Detaches the synthesizer from the audio device once speaking ends.
                    tts.SetOutputToNull()
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Public Function SpeakAsync(txt As String, voice As String, rate As PromptRate, fmt As SpeechAudioFormatInfo) As Boolean
            Try
                Me.AsyncCall = True
                Dim enm = Linq.Enumerable.Where(m_InstalledVoices, Function(iv) iv.VoiceInfo.Name = voice)
                If enm.Count > 0 Then
                    Me.FileName = ""

                    ' Failures while selecting the voice, rate or output are swallowed, so
                    ' speaking goes ahead with whatever settings the synthesizer already had.
                    Try
                        tts.SelectVoice(voice)
                        tts.Rate = Rates(rate)
                        tts.SetOutputToDefaultAudioDevice()

                    Catch ex As Exception

                    End Try

                    ' Returns at once; the end is reported through SpeakCompeleted.
                    tts.SpeakAsync(txt)

                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Public Function BeginSpeak(txt As String, voice As String, rate As PromptRate, fmt As SpeechAudioFormatInfo, callback As AsyncCallback, state As Object) As IAsyncResult
            Dim fun As New Func(Of Object(), Byte())(AddressOf SpeakWithArgs)
            ' The order FileName, txt, voice, rate, fmt must match the indexes that SpeakWithArgs
            ' reads.
            Dim args As Object() = New Object(4) {FileName, txt, voice, rate, fmt}
            Return fun.BeginInvoke(args, callback, state)

        End Function

        Private Shared Function SpeakWithArgs(p As Object()) As Byte()
            ' Each background call gets its own instance and synthesizer, so it shares no output
            ' or state with the caller's instance.
            Dim speaker As New TTSWaveSpeaker(p(0).ToString)
            speaker.Speak(p(1), p(2), CType(p(3), PromptRate), CType(p(4), SpeechAudioFormatInfo))
            Return speaker.Result
        End Function
#End Region

#Region "Speak to file"
        ''' <summary>
        ''' Requires FileName to be a writable path beforehand. The wave is written in fmt, read
        ''' back into Result, and the file is deleted before returning.
        ''' </summary>
        Public Function SpeakToFile(txt As String, voice As String, rate As PromptRate, fmt As SpeechAudioFormatInfo) As Boolean

            Try
                Me.AsyncCall = False
                Dim enm = Linq.Enumerable.Where(m_InstalledVoices, Function(iv) iv.VoiceInfo.Name = voice)
                If enm.Count > 0 Then
                    tts.SelectVoice(voice)
                    tts.Rate = Rates(rate)
                    tts.SetOutputToWaveFile(FileName, fmt)
                    tts.Speak(txt)
                    tts.SpeakAsyncCancelAll()
                    ' Releases the wave file so the read and delete that follow can open it.
                    tts.SetOutputToNull()
                    Result = File.ReadAllBytes(FileName)
                    File.Delete(FileName)
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Public Function SpeakToFileAsync(txt As String, voice As String, rate As PromptRate, fmt As SpeechAudioFormatInfo) As Boolean
            Try
                Me.AsyncCall = True
                Dim enm = Linq.Enumerable.Where(m_InstalledVoices, Function(iv) iv.VoiceInfo.Name = voice)
                If enm.Count > 0 Then
                    tts.SelectVoice(voice)
                    tts.Rate = Rates(rate)
                    ' Output stays on the file until the completion handler calls SetOutputToNull
                    ' and reads it.
                    tts.SetOutputToWaveFile(FileName, fmt)
                    tts.SpeakAsync(txt)

                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function BeginSpeakToFile(txt As String, voice As String, rate As PromptRate, fmt As SpeechAudioFormatInfo, callback As AsyncCallback, state As Object) As IAsyncResult
            Dim fun As New Func(Of Object(), Byte())(AddressOf SpeakToFileWithArgs)
            Dim args As Object() = New Object(4) {FileName, txt, voice, rate, fmt}
            Return fun.BeginInvoke(args, callback, state)

        End Function

        Private Shared Function SpeakToFileWithArgs(p As Object()) As Byte()
            Dim speaker As New TTSWaveSpeaker(p(0).ToString)
            ' Same pattern as SpeakWithArgs, but through the file path, so Result holds the
            ' rendered wave bytes.
            speaker.SpeakToFile(p(1), p(2), CType(p(3), PromptRate), CType(p(4), SpeechAudioFormatInfo))
            Return speaker.Result
        End Function

#End Region

        Public Sub SpeakAsyncCancelAll()
            ' Cancels prompts queued by SpeakAsync or SpeakToFileAsync on this instance's
            ' synthesizer.
            tts.SpeakAsyncCancelAll()
        End Sub

        Private Function GetAllFormats() As ReadOnlyCollection(Of SpeechAudioFormatInfo)

            Dim fmts As New List(Of SpeechAudioFormatInfo)
            Dim fmt As SpeechAudioFormatInfo

            ' Five sample rates times two bit depths times two channel counts gives 20 formats.
            ' Channel varies fastest, so Formats(1) is 16384 Hz 8-bit stereo and the last is 49152
            ' Hz 16-bit stereo. Rates are Sample * 1024, not * 1000.
            For Sample = 16 To 48 Step 8
                For Bits = 8 To 16 Step 8
                    For Channel = 1 To 2
                        fmt = New SpeechAudioFormatInfo(Sample * 1024, Bits, Channel)
                        fmts.Add(fmt)
                    Next
                Next
            Next

            Return New ReadOnlyCollection(Of SpeechAudioFormatInfo)(fmts)

        End Function

        ''' <summary>
        ''' After an async call that had a FileName, the wave file is read here (SpeakToFile reads
        ''' its own). SetOutputToNull releases the file first so it can be opened. The file is
        ''' deleted after the copy, so Result holds the only copy of the audio.
        ''' </summary>
        Private Sub tts_SpeakCompleted(sender As Object, e As SpeakCompletedEventArgs) Handles tts.SpeakCompleted

            ' A synthesis error is rethrown only while a debugger is attached; otherwise it
            ' reaches subscribers inside e.
            If e.Error IsNot Nothing Then
                If Diagnostics.Debugger.IsAttached Then
                    Throw e.Error
                End If
            Else
                If AsyncCall Then
                    If Not String.IsNullOrEmpty(FileName) Then
                        tts.SetOutputToNull()
                        Using fs As New FileStream(FileName, FileMode.Open)
                            Using ms As New MemoryStream
                                fs.CopyTo(ms)
                                ms.Flush()
                                Result = ms.ToArray
                            End Using
                        End Using
                        File.Delete(FileName)
                    End If

                End If

            End If


            ' Raised in every case, including errors and cancellations, after any file collection
            ' has finished.
            RaiseEvent SpeakCompeleted(Me, e)
        End Sub
    End Class
End Namespace
