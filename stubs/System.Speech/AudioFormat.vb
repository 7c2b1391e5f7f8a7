' Stand-in for System.Speech.AudioFormat of the .NET Framework (absent from Mono): the wave format
' a SpeechSynthesizer writes to a file.
Namespace System.Speech.AudioFormat
    Public Enum AudioBitsPerSample
        Eight = 8
        Sixteen = 16
    End Enum

    Public Enum AudioChannel
        Mono = 1
        Stereo = 2
    End Enum

    ''' <summary>
    ''' A PCM format: samples per second, 8 or 16 bits a sample, one or two channels.
    ''' </summary>
    Public Class SpeechAudioFormatInfo
        Friend ReadOnly SamplesPerSecond As Integer
        Friend ReadOnly BitsPerSample As Integer
        Friend ReadOnly ChannelCount As Integer

        Public Sub New(samplesPerSecond As Integer, bitsPerSample As AudioBitsPerSample, channel As AudioChannel)
            Me.SamplesPerSecond = samplesPerSecond
            Me.BitsPerSample = bitsPerSample
            Me.ChannelCount = channel
        End Sub
    End Class
End Namespace
