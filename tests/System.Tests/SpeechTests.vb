Imports System.Globalization
Imports System.IO
Imports System.Runtime.Remoting.Messaging
Imports System.Speech
Imports System.Speech.Synthesis

''' <summary>
''' The constructor-time fields below run again for each test, because xUnit builds a new instance
''' per test and calls Dispose after it.
''' </summary>
Public Class SpeechTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh GUID-named folder under the temp path keeps each test's wave file apart, so tests
    ''' cannot see one another's output.
    ''' </summary>
    Private ReadOnly root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "speechtests_" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly waveFile As String = Path.Combine(root, "speech.wav")
    Private ReadOnly speaker As New TTSWaveSpeaker(waveFile)
    ''' <summary>
    ''' The voice is looked up once by name and passed as the voice argument in every speaking call
    ''' below.
    ''' </summary>
    Private ReadOnly english As String = speaker.GetVoiceByName("English_(America)")

    ''' <summary>
    ''' Deletes the folder and everything left in it, so no test leaves files behind.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Offset 24 holds the sample rate in the canonical RIFF/WAVE header.
    ''' </summary>
    Private Shared Sub AssertWave(wave As Byte(), samplesPerSecond As Integer)
        Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(wave, 0, 4))
        Assert.Equal(samplesPerSecond, BitConverter.ToInt32(wave, 24))
    End Sub

    <Fact>
    Public Sub SpeakToFileFillsResultWithAWaveThatGrowsWithTheText()
        Const sentence As String = "This sentence is a good deal longer than the first one."
        ' Empty text gives a wave with no samples.
        Assert.True(speaker.SpeakToFile("", english, PromptRate.NotSet, speaker.Formats(0)))
        ' The format at index 0 is expected to report 16384 samples per second.
        AssertWave(speaker.Result, 16384)
        ' 44 bytes is the size of a canonical WAVE header, so nothing follows it.
        Assert.Equal(44, speaker.Result.Length)
        Assert.True(speaker.SpeakToFile("Hello.", english, PromptRate.NotSet, speaker.Formats(0)))
        Dim shortWave As Byte() = speaker.Result
        AssertWave(shortWave, 16384)
        ' The wave stays in Result only, and no file is left at the path given to the speaker.
        Assert.False(File.Exists(waveFile))

        Assert.True(speaker.SpeakToFile(sentence, english, PromptRate.NotSet, speaker.Formats(0)))
        ' Size grows with text length: the longer sentence gives more than twice the bytes.
        Assert.True(speaker.Result.Length > 2 * shortWave.Length)

        speaker.SpeakToFile(sentence, english, PromptRate.ExtraSlow, speaker.Formats(0))
        Dim slow As Integer = speaker.Result.Length
        speaker.SpeakToFile(sentence, english, PromptRate.ExtraFast, speaker.Formats(0))
        ' Rate changes duration at a fixed format, so extra slow gives more than twice the bytes
        ' of extra fast.
        Assert.True(slow > 2 * speaker.Result.Length)
    End Sub

    <Fact>
    Public Sub AsyncAndBeginSpeakToFileHandBackTheWave()
        Dim completed As New Threading.ManualResetEventSlim()
        ' SpeakCompeleted is the only signal that the asynchronous call has finished and Result is
        ' ready.
        AddHandler speaker.SpeakCompeleted, Sub(sender, e) completed.Set()
        Assert.True(speaker.SpeakToFileAsync("Hello.", english, PromptRate.NotSet, speaker.Formats(19)))
        ' The 30-second bound turns a missing event into a failure rather than a hung test.
        Assert.True(completed.Wait(TimeSpan.FromSeconds(30)))
        AssertWave(speaker.Result, 49152)
        Assert.False(File.Exists(waveFile))

        ' Both callback and state are Nothing, so the result is gathered by blocking below.
        Dim pending As AsyncResult = speaker.BeginSpeakToFile("Hello.", english, PromptRate.NotSet, speaker.Formats(0), Nothing, Nothing)
        ' The cast must match the delegate type exactly, or DirectCast throws, and EndInvoke
        ' blocks until the wave bytes are returned.
        AssertWave(DirectCast(pending.AsyncDelegate, Func(Of Object(), Byte())).EndInvoke(pending), 16384)
    End Sub

    <Fact>
    Public Sub VoicesArePickedByCultureOrNameWithFallbacks()
        Assert.StartsWith("Chinese_(Mandarin", speaker.GetVoiceByCulture(New CultureInfo("zh-CN")))
        ' A culture with no installed voice yields an empty string instead of an exception.
        Assert.Equal("", speaker.GetVoiceByCulture(New CultureInfo("fo-FO")))
        Assert.StartsWith("Chinese_(Mandarin", speaker.GetVoiceByName("Mandarin"))
        ' The lowercase name is expected to fall back to the first installed voice.
        Assert.Equal(speaker.InstalledVoices(0).VoiceInfo.Name, speaker.GetVoiceByName("mandarin"))
    End Sub

    <Fact>
    Public Sub SpeakNeedsAnInstalledVoice()
        ' An unknown voice name makes Speak return False.
        Assert.False(speaker.Speak("Hello.", "No such voice", PromptRate.NotSet, speaker.Formats(0)))
        Assert.True(speaker.Speak("你好"))
    End Sub
End Class
