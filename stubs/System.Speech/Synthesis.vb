' Stand-in for System.Speech.Synthesis of the .NET Framework (absent from Mono): the synthesizer,
' voices and events that 003's TTSWaveSpeaker uses. The installed voices are espeak-ng's, and every
' prompt is spoken by running Debian's espeak-ng.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Speech.AudioFormat
Imports System.Text.RegularExpressions

Namespace System.Speech.Synthesis
    Public Enum PromptRate
        NotSet = 0
        ExtraFast = 1
        Fast = 2
        Medium = 3
        Slow = 4
        ExtraSlow = 5
    End Enum

    Public Class VoiceInfo
        Public ReadOnly Property Name As String
        Public ReadOnly Property Culture As CultureInfo
        ''' <summary>espeak-ng's identifier of the voice (its file), given to -v.</summary>
        Friend ReadOnly Identifier As String

        Friend Sub New(name As String, culture As CultureInfo, identifier As String)
            Me.Name = name
            Me.Culture = culture
            Me.Identifier = identifier
        End Sub
    End Class

    Public Class InstalledVoice
        Public ReadOnly Property VoiceInfo As VoiceInfo

        Friend Sub New(info As VoiceInfo)
            VoiceInfo = info
        End Sub
    End Class

    Public Class SpeakCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Friend Sub New([error] As Exception, cancelled As Boolean)
            MyBase.New([error], cancelled, Nothing)
        End Sub
    End Class

    ''' <summary>
    ''' Speaks prompts one after another with espeak-ng, to the audio device (nowhere when there is
    ''' none), to a wave file or to nothing. Speak waits; SpeakAsync queues the prompt and raises
    ''' SpeakCompleted when it is done or cancelled.
    ''' </summary>
    Public NotInheritable Class SpeechSynthesizer
        Private ReadOnly m_lock As New Object
        Private m_queue As Task = Task.FromResult(0)
        Private m_generation As Integer
        Private m_current As Process
        Private m_voices As ReadOnlyCollection(Of InstalledVoice)
        Private m_voice As VoiceInfo
        Private m_toDevice As Boolean = True
        Private m_waveFile As WaveFile

        Public Event SpeakCompleted As EventHandler(Of SpeakCompletedEventArgs)

        ''' <summary>
        ''' -10 (a third of the normal speed) to 10 (three times it); 0 is espeak-ng's normal 175
        ''' words a minute.
        ''' </summary>
        Public Property Rate As Integer

        ''' <summary>
        ''' espeak-ng's voices, in its order, each with the first of its languages that names a
        ''' culture (made specific, so "zh" gives zh-CN), else the invariant culture.
        ''' </summary>
        Public Function GetInstalledVoices() As ReadOnlyCollection(Of InstalledVoice)
            If m_voices Is Nothing Then
                Dim voices As New List(Of InstalledVoice)
                Dim listing As String = Text.Encoding.UTF8.GetString(RunEspeak("--voices", Nothing, m_generation))
                For Each line As String In listing.Split(ControlChars.Lf).Skip(1)
                    ' Pty Language Age/Gender VoiceName File (OtherLanguage Priority)...
                    Dim columns As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If columns.Length < 5 Then Continue For
                    Dim languages = {columns(1)}.Concat(From m As Match In Regex.Matches(line, "\((\S+) \d+\)") Select m.Groups(1).Value)
                    voices.Add(New InstalledVoice(New VoiceInfo(columns(3), ToCulture(languages), columns(4))))
                Next
                m_voices = voices.AsReadOnly()
            End If
            Return m_voices
        End Function

        Private Shared Function ToCulture(languages As IEnumerable(Of String)) As CultureInfo
            For Each language As String In languages
                Try
                    Return CultureInfo.CreateSpecificCulture(language)
                Catch ex As Exception
                End Try
            Next
            Return CultureInfo.InvariantCulture
        End Function

        Public Sub SelectVoice(name As String)
            Dim match As InstalledVoice = GetInstalledVoices().FirstOrDefault(Function(v) v.VoiceInfo.Name = name)
            If match Is Nothing Then Throw New ArgumentException("No installed voice is named " & name & ".", NameOf(name))
            m_voice = match.VoiceInfo
        End Sub

        Public Sub SetOutputToDefaultAudioDevice()
            m_toDevice = True
            m_waveFile = Nothing
        End Sub

        Public Sub SetOutputToNull()
            m_toDevice = False
            m_waveFile = Nothing
        End Sub

        ''' <summary>
        ''' Creates the wave file at once; the prompts spoken until the output changes are written
        ''' to it one after another, in formatInfo.
        ''' </summary>
        Public Sub SetOutputToWaveFile(path As String, formatInfo As SpeechAudioFormatInfo)
            m_toDevice = False
            m_waveFile = New WaveFile(path, formatInfo)
        End Sub

        Public Sub Speak(textToSpeak As String)
            Dim result As SpeakCompletedEventArgs = Enqueue(textToSpeak).Result
            If result.Error IsNot Nothing Then Throw result.Error
        End Sub

        Public Sub SpeakAsync(textToSpeak As String)
            Enqueue(textToSpeak).ContinueWith(Sub(prompt) RaiseEvent SpeakCompleted(Me, prompt.Result), TaskScheduler.Default)
        End Sub

        ''' <summary>
        ''' Cancels the prompt being spoken and every queued one.
        ''' </summary>
        Public Sub SpeakAsyncCancelAll()
            SyncLock m_lock
                m_generation += 1
                If m_current IsNot Nothing AndAlso Not m_current.HasExited Then m_current.Kill()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Queues the prompt with the voice, rate and output set now.
        ''' </summary>
        Private Function Enqueue(textToSpeak As String) As Task(Of SpeakCompletedEventArgs)
            SyncLock m_lock
                Dim generation As Integer = m_generation
                Dim voice As VoiceInfo = m_voice
                Dim speed As Integer = Math.Max(80, Math.Min(450, CInt(175 * 3 ^ (Rate / 10))))
                Dim arguments As String = $"-b 1 --stdin -s {speed}" & If(voice Is Nothing, "", $" -v {voice.Identifier}") & If(m_toDevice, "", " --stdout")
                Dim waveFile As WaveFile = m_waveFile
                Dim prompt As Task(Of SpeakCompletedEventArgs) = m_queue.ContinueWith(
                    Function(previous)
                        Try
                            Dim wave As Byte() = RunEspeak(arguments, textToSpeak, generation)
                            If wave Is Nothing Then Return New SpeakCompletedEventArgs(Nothing, True)
                            ' espeak-ng writes nothing for empty text, which leaves the file a wave with no samples.
                            If waveFile IsNot Nothing AndAlso wave.Length > 0 Then waveFile.Append(wave)
                            Return New SpeakCompletedEventArgs(Nothing, False)
                        Catch ex As Exception
                            Return New SpeakCompletedEventArgs(ex, False)
                        End Try
                    End Function, TaskScheduler.Default)
                m_queue = prompt
                Return prompt
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs espeak-ng with input on its standard input and returns its standard output, or
        ''' Nothing when the run is cancelled.
        ''' </summary>
        Private Function RunEspeak(arguments As String, input As String, generation As Integer) As Byte()
            Dim info As New ProcessStartInfo("espeak-ng", arguments) With {
                .UseShellExecute = False, .CreateNoWindow = True,
                .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Dim espeak As Process
            SyncLock m_lock
                If generation <> m_generation Then Return Nothing
                espeak = Process.Start(info)
                m_current = espeak
            End SyncLock
            Using espeak
                Dim errors As Task(Of String) = espeak.StandardError.ReadToEndAsync()
                Dim writing As Task = Task.Run(
                    Sub()
                        Dim bytes As Byte() = New Text.UTF8Encoding(False).GetBytes(If(input, ""))
                        espeak.StandardInput.BaseStream.Write(bytes, 0, bytes.Length)
                        espeak.StandardInput.Close()
                    End Sub)
                Dim output As New MemoryStream
                espeak.StandardOutput.BaseStream.CopyTo(output)
                espeak.WaitForExit()
                SyncLock m_lock
                    m_current = Nothing
                    If generation <> m_generation Then Return Nothing
                End SyncLock
                writing.Wait()
                If espeak.ExitCode <> 0 Then Throw New InvalidOperationException("espeak-ng failed: " & errors.Result)
                Return output.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' A PCM wave file in a given format, rewritten whole each time speech is added.
        ''' </summary>
        Private NotInheritable Class WaveFile
            Private ReadOnly m_path As String
            Private ReadOnly m_format As SpeechAudioFormatInfo
            Private ReadOnly m_data As New MemoryStream

            Public Sub New(path As String, format As SpeechAudioFormatInfo)
                m_path = path
                m_format = format
                Save()
            End Sub

            ''' <summary>
            ''' Adds espeak-ng's wave (16-bit mono PCM after a 44-byte header that gives its sample
            ''' rate), resampled to the file's rate, bits and channels.
            ''' </summary>
            Public Sub Append(wave As Byte())
                SyncLock m_data
                    Dim sourceRate As Integer = BitConverter.ToInt32(wave, 24)
                    Dim sourceCount As Long = (wave.Length - 44) \ 2
                    For i As Long = 0 To sourceCount * m_format.SamplesPerSecond \ sourceRate - 1
                        Dim sample As Short = BitConverter.ToInt16(wave, CInt(44 + 2 * (i * sourceRate \ m_format.SamplesPerSecond)))
                        For channel As Integer = 1 To m_format.ChannelCount
                            If m_format.BitsPerSample = 8 Then
                                m_data.WriteByte(CByte((sample >> 8) + 128))
                            Else
                                m_data.Write(BitConverter.GetBytes(sample), 0, 2)
                            End If
                        Next
                    Next
                    Save()
                End SyncLock
            End Sub

            Private Sub Save()
                Dim blockAlign As Integer = m_format.ChannelCount * m_format.BitsPerSample \ 8
                Using writer As New BinaryWriter(File.Create(m_path))
                    writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                    writer.Write(CInt(36 + m_data.Length))
                    writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                    writer.Write(16)
                    writer.Write(CShort(1))
                    writer.Write(CShort(m_format.ChannelCount))
                    writer.Write(m_format.SamplesPerSecond)
                    writer.Write(m_format.SamplesPerSecond * blockAlign)
                    writer.Write(CShort(blockAlign))
                    writer.Write(CShort(m_format.BitsPerSample))
                    writer.Write(Text.Encoding.ASCII.GetBytes("data"))
                    writer.Write(CInt(m_data.Length))
                    writer.Flush()
                    m_data.WriteTo(writer.BaseStream)
                End Using
            End Sub
        End Class
    End Class
End Namespace
