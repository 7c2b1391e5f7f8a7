' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework.Audio): sound effects read from PCM WAV
' data. No sound is output: an instance reports Playing for the length of its sound (or until
' stopped, when looped).
Imports System.IO

Namespace Microsoft.Xna.Framework.Audio

    Public Class SoundEffect
        Private ReadOnly m_duration As TimeSpan

        Private Sub New(duration As TimeSpan)
            m_duration = duration
        End Sub

        Friend ReadOnly Property Duration As TimeSpan
            Get
                Return m_duration
            End Get
        End Property

        ''' <summary>Reads a RIFF WAVE of 8- or 16-bit PCM, mono or stereo; its length comes from the header.</summary>
        Public Shared Function FromStream(stream As Stream) As SoundEffect
            If stream Is Nothing Then Throw New ArgumentNullException("stream")
            Const invalid = "Ensure that the specified stream contains valid PCM mono or stereo wave data."
            Try
                Using reader As New BinaryReader(stream, Text.Encoding.ASCII, True)
                    If New String(reader.ReadChars(4)) <> "RIFF" Then Throw New ArgumentException(invalid)
                    reader.ReadInt32()
                    If New String(reader.ReadChars(4)) <> "WAVE" Then Throw New ArgumentException(invalid)
                    Dim format As Short = 0, channels As Short = 0, bitsPerSample As Short = 0, blockAlign As Short = 0
                    Dim sampleRate = 0
                    Do
                        Dim chunkId = New String(reader.ReadChars(4))
                        Dim chunkSize = reader.ReadInt32()
                        If chunkId = "fmt " Then
                            format = reader.ReadInt16()
                            channels = reader.ReadInt16()
                            sampleRate = reader.ReadInt32()
                            reader.ReadInt32()
                            blockAlign = reader.ReadInt16()
                            bitsPerSample = reader.ReadInt16()
                            reader.ReadBytes(chunkSize - 16 + (chunkSize And 1))
                        ElseIf chunkId = "data" Then
                            If format <> 1 OrElse (channels <> 1 AndAlso channels <> 2) OrElse
                               (bitsPerSample <> 8 AndAlso bitsPerSample <> 16) OrElse sampleRate <= 0 OrElse blockAlign <= 0 Then
                                Throw New ArgumentException(invalid)
                            End If
                            Return New SoundEffect(TimeSpan.FromTicks(CLng((chunkSize \ blockAlign) * TimeSpan.TicksPerSecond / sampleRate)))
                        Else
                            reader.ReadBytes(chunkSize + (chunkSize And 1))
                        End If
                    Loop
                End Using
            Catch ex As EndOfStreamException
                Throw New ArgumentException(invalid, ex)
            End Try
        End Function

        Public Function CreateInstance() As SoundEffectInstance
            Return New SoundEffectInstance(Me)
        End Function
    End Class

    Public Class SoundEffectInstance
        Implements IDisposable

        Private ReadOnly m_effect As SoundEffect
        Private ReadOnly m_clock As New Stopwatch()
        Private m_playing As Boolean

        Friend Sub New(effect As SoundEffect)
            m_effect = effect
        End Sub

        Public Property IsLooped As Boolean
        ''' <summary>
        ''' XNA rejects a volume outside 0 to 1 with an exception; this stub stores any value.
        ''' </summary>
        Public Property Volume As Single = 1.0F

        ''' <summary>Playing from Play until the sound's length has passed (never, when looped) or Stop.</summary>
        Public ReadOnly Property State As SoundState
            Get
                SyncLock m_clock
                    If m_playing AndAlso Not IsLooped AndAlso m_clock.Elapsed >= m_effect.Duration Then
                        m_playing = False
                        m_clock.Reset()
                    End If
                    Return If(m_playing, SoundState.Playing, SoundState.Stopped)
                End SyncLock
            End Get
        End Property

        Public Sub Play()
            If State = SoundState.Playing Then Return
            SyncLock m_clock
                m_playing = True
                m_clock.Restart()
            End SyncLock
        End Sub

        Public Sub [Stop](immediate As Boolean)
            SyncLock m_clock
                m_playing = False
                m_clock.Reset()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Here Dispose only stops, and Play works again afterwards, whereas XNA throws
        ''' ObjectDisposedException for a disposed instance.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop](True)
        End Sub
    End Class

    ''' <summary>
    ''' XNA also has Paused with the value 1; this stub has no pause, so State never reports it.
    ''' </summary>
    Public Enum SoundState
        Playing = 0
        Stopped = 2
    End Enum

End Namespace
