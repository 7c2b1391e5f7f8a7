' Wraps one sound that plays either through an XNA SoundEffectInstance or through an NAudio
' WaveOut device fed by a PCM WaveStream, which is used for MP3, WAV or AIFF data that XNA fails
' to read. Each Play call starts a background thread and records it in m_threads with a state
' tuple holding its list index, the sound object and a stop flag. That index is returned to the
' caller, accepted by Stop and reported by Completed. Playing threads poll every 100 ms and read
' the stop flag that Stop sets. IsXnaFormat picks the path and needs Instance or the device to be
' set first.
Imports Microsoft.Xna.Framework.Audio
Imports NAudio.Wave
Imports Ixteria.Foundation.Diagnostics
Imports System.IO
Imports System.Threading

Public Class AudioObject
    Inherits ResourceObjectBase

    ''' <summary>
    ''' Each entry pairs a playing thread with its state: Item1 is the entry's own index in this
    ''' list, Item2 is the SoundEffectInstance or WaveStream to play, and Item3 is the stop flag
    ''' that Stop sets to True.
    ''' </summary>
    Private m_threads As New List(Of MutableTuple(Of Thread, MutableTuple(Of Int32, Object, Boolean)))
    ''' <summary>
    ''' Play threads pass the play index. The PlaybackStopped handler passes a default argument with
    ''' no index.
    ''' </summary>
    Public Event Completed(ByVal sender As Object, ByVal e As EventArgs(Of Int32))

    Public Overloads Function Play() As Int32
        Dim nt As New Thread(AddressOf PlayOnThread)
        ' Item1 starts empty because the index is known only after the entry is added. Item2 takes
        ' the current volumeStream, so once Volume has been used NAudio plays go through the
        ' WaveChannel32 wrapper.
        Dim parm As New MutableTuple(Of Int32, Object, Boolean)(Nothing, If(Me.Instance Is Nothing, Me.volumeStream, Me.Instance), False)
        Dim entry As New MutableTuple(Of Thread, MutableTuple(Of Int32, Object, Boolean))(nt, parm)

        m_threads.Add(entry)
        ' Stop(index) replaces a slot with Nothing instead of removing it, so indices handed out
        ' earlier stay valid until Stop() clears the list and numbering restarts at 0.
        Dim ret = m_threads.IndexOf(entry)
        parm.Item1 = ret
        ' The index is written into the state before the thread starts, so the thread always sees
        ' its own index.
        nt.Start(parm)

        Return ret
    End Function

    ''' <summary>
    ''' Looping and volume apply only to XNA sounds. For an NAudio sound this falls back to Play()
    ''' and ignores both arguments.
    ''' </summary>
    Public Overloads Function Play(ByVal isLoop As Boolean, ByVal vol As Single) As Int32
        If Me.IsXnaFormat Then
            Dim nt As New Thread(Sub(obj As Object)
                                     Try

                                         Dim state As MutableTuple(Of Int32, Object, Boolean) = obj
                                         Dim s As SoundEffectInstance = state.Item2
                                         s.IsLooped = isLoop
                                         s.Volume = vol
                                         s.Play()

                                         ' This loop, unlike PlayOnThread, ignores the stop flag,
                                         ' so the thread ends as soon as the sound leaves the
                                         ' Playing state.
                                         While (s.State = SoundState.Playing)
                                             Thread.Sleep(100)
                                         End While

                                         RaiseEvent Completed(Me, New EventArgs(Of Int32)(state.Item1))
                                     Catch ex As Exception
                                         Tracer.Default.TraceMessage(ex.Message & vbCrLf & ex.StackTrace.ToString)
                                     End Try
                                 End Sub)
            ' The entry and index are set up in the same order as in Play().
            Dim parm As New MutableTuple(Of Int32, Object, Boolean)(Nothing, If(Me.Instance Is Nothing, Me.volumeStream, Me.Instance), False)
            Dim entry As New MutableTuple(Of Thread, MutableTuple(Of Int32, Object, Boolean))(nt, parm)

            m_threads.Add(entry)
            Dim ret = m_threads.IndexOf(entry)
            parm.Item1 = ret
            nt.Start(parm)

            Return ret
        End If

        Return Me.Play()
    End Function


    ' # Gets or sets the "looping" state of the SoundEffectInstance.
    '# A Boolean that is true if the sound effect is looping.
    Public Property IsLoop As Boolean
        Get
            ' Only XNA sounds have an Instance and loop. For NAudio sounds Instance is Nothing: they
            ' read False and ignore a set, as Play(isLoop, vol) ignores its isLoop.
            Return Instance IsNot Nothing AndAlso Instance.IsLooped
        End Get
        Set(value As Boolean)
            If Instance IsNot Nothing Then Instance.IsLooped = value
        End Set
    End Property

    ' # Gets or sets the volume of the playing sound.
    Public Property Volume As Single
        Get
            ' XNA volume is used as given. NAudio volume is exposed on a 0 to 100 scale: setting
            ' 50 gives WaveChannel32.Volume 0.5, and 0.5 reads back as 50. The first use puts the
            ' stream behind that channel, which later plays then go through.
            If Me.IsXnaFormat Then
                Return Instance.Volume
            Else
                If Not TypeOf Me.volumeStream Is WaveChannel32 Then Me.volumeStream = New WaveChannel32(Me.volumeStream) With {.PadWithZeroes = False}
                Dim wc As WaveChannel32 = Me.volumeStream
                Return wc.Volume * 100
            End If
        End Get
        Set(value As Single)
            If Me.IsXnaFormat Then
                Instance.Volume = value
            Else
                If Not TypeOf Me.volumeStream Is WaveChannel32 Then Me.volumeStream = New WaveChannel32(Me.volumeStream) With {.PadWithZeroes = False}
                Dim wc As WaveChannel32 = Me.volumeStream
                wc.Volume = value / 100
            End If
        End Set
    End Property


    '     Stops playing a sound with the stopping behavior.
    ' Parameters:
    '   immediately:
    '     Stopping behavior: immediately (true) or after playing the release phase
    '     of the sound (false).
    Public Sub [Stop](Optional ByVal index As Int32 = -1, Optional ByVal immediately As Boolean = True)
        ' Without an index, every play is flagged and the shared instance or device is stopped.
        ' With an index, only that play's flag is set and its slot cleared; the shared instance or
        ' device keeps playing.
        Try
            If index = -1 Then
                For Each entry As MutableTuple(Of Thread, MutableTuple(Of Int32, Object, Boolean)) In m_threads
                    Try
                        If entry IsNot Nothing Then
                            ' Setting the flag lets a waiting play thread leave its polling loop
                            ' once the sound is no longer playing.
                            entry.Item2.Item3 = True
                        End If
                    Catch ex As Exception
                        Tracer.Default.TraceMessage(ex.Message & vbCrLf & ex.StackTrace.ToString)
                    End Try
                Next

                If Me.IsXnaFormat Then
                    Me.Instance.Stop(immediately)
                Else
                    Me.waveOutDevice.Stop()
                End If

                ' Clearing restarts index numbering, so indices from earlier plays are no longer
                ' valid.
                m_threads.Clear()
            Else
                Me.m_threads(index).Item2.Item3 = True
                Me.m_threads(index) = Nothing
            End If
        Catch ex As Exception
            Tracer.Default.TraceMessage(ex.Message & vbCrLf & ex.StackTrace.ToString)
            ' Any failure, such as an index out of range, also drops all entries.
            m_threads.Clear()
        End Try
    End Sub

    Public Overrides Function Load(g As Microsoft.Xna.Framework.Game) As Boolean
        If Me.IsLoaded Then Return True

        ' Only content-pipeline sounds load here. A single instance is created and shared by every
        ' later play.
        Me.Instance = g.Content.Load(Of SoundEffect)(Me.FileName).CreateInstance()
        Me.IsLoaded = True

        Return True
    End Function

    Public Shared Function LoadFromData(name As String, filename As String, data As Byte()) As AudioObject
        ' The stream stays open: an NAudio sound reads from it whenever it plays.
        Dim ms As New IO.MemoryStream(data)
        Return LoadFromStream(name, filename, ms)
    End Function

    Public Shared Function LoadFromStream(name As String, filename As String, stream As IO.Stream) As AudioObject
        ' The start position is saved so each fallback reader can rewind to where the data began.
        Dim start = stream.Position
        Try
            ' XNA is tried first; any exception it throws moves on to the NAudio readers.
            Dim sef = Microsoft.Xna.Framework.Audio.SoundEffect.FromStream(stream)
            Return New AudioObject(name, filename, sef)
        Catch ex As Exception
            Try
                Dim wstream = LoadNonXnbStream(stream, start)
                Return New AudioObject(name, filename, wstream)
            Catch ex2 As Exception
                Dim msg As String = filename & vbCrLf & ex2.Message & vbCrLf & ex2.StackTrace.ToString
                Tracer.Default.TraceMessage(msg)
                ' If every format fails, callers get an ArgumentException whose message starts
                ' with the file name.
                Throw New ArgumentException(msg)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Tries MP3, then WAV, then AIFF, each from start, and returns the result converted to PCM.
    ''' </summary>
    Private Shared Function LoadNonXnbStream(stream As IO.Stream, start As Long) As WaveStream
        ' count selects the reader to try, and each failed reader bumps it. When MP3, WAV and AIFF
        ' all fail, count becomes 3, Case Else throws, and the When filter (3 <= 2 is false) lets
        ' that exception escape to LoadFromStream.
        Dim count = 0
        Dim wchannel As WaveStream = Nothing

        While wchannel Is Nothing
            Try
                stream.Position = start
                Select Case count
                    Case 0
                        wchannel = New Mp3FileReader(stream)
                    Case 1
                        wchannel = New WaveFileReader(stream)
                    Case 2
                        wchannel = New AiffFileReader(stream)
                    Case Else
                        Throw New ArgumentException("Invalid audio file format.")
                End Select
            Catch ex As Exception When count <= 2
                count += 1
            End Try
        End While

        ' The returned PCM stream is what the NAudio path plays and what Volume may later wrap.
        Return WaveFormatConversionStream.CreatePcmStream(wchannel)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Stopping first flags every waiting play thread before the sound objects are disposed.
        Me.Stop()
        If Me.IsXnaFormat Then
            Me.Instance.Dispose()
        Else
            Me.volumeStream.Dispose()
            Me.waveOutDevice.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String, ByVal fileName As String)
        MyBase.New(name, fileName)

        ' Neither Instance nor the device is set here, so IsXnaFormat throws until Load assigns
        ' Instance.
        Me.Instance = Nothing
    End Sub

    Public Sub New(ByVal name As String, ByVal fileName As String, ByVal snd As SoundEffect)
        MyBase.New(name, fileName)

        Me.Instance = snd.CreateInstance()
        Me.volumeStream = Nothing
        Me.IsLoaded = True
    End Sub

    Public Sub New(ByVal name As String, ByVal fileName As String, ByVal ws As WaveStream)
        MyBase.New(name, fileName)

        ' The device is created up front, which makes IsXnaFormat return False for this object.
        Me.waveOutDevice = New WaveOut(NAudio.Wave.WaveCallbackInfo.FunctionCallback())
        Me.volumeStream = ws
        Me.Instance = Nothing
        Me.IsLoaded = True
    End Sub

    Private Sub PlayNonXnb(ByVal index As Int32, ByVal wchannel As WaveStream, ByVal parm As MutableTuple(Of Int32, Object, Boolean))
        Try
            If waveOutDevice Is Nothing Then
                waveOutDevice = New WaveOut(NAudio.Wave.WaveCallbackInfo.FunctionCallback())
                Tracer.Default.TraceMessage("The device has not been ready until we need it.")
            Else
                ' There is one device per object, so a new NAudio play stops whatever that device
                ' was playing before reinitialising it.
                Me.waveOutDevice.Stop()
            End If

            ' Every play starts from the beginning of the sound.
            wchannel.Position = 0
            ' The reduction stream wraps the PCM data before it is handed to the device.
            Dim channel = New BlockAlignReductionStream(wchannel)

            waveOutDevice.Init(channel)
            waveOutDevice.Play()

            ' The thread leaves this loop only when the device is no longer playing and Stop has
            ' set this play's flag.
            While Me.waveOutDevice.PlaybackState = PlaybackState.Playing Or Not parm.Item3
                Thread.Sleep(100)
            End While
        Catch ex As Exception

        End Try

    End Sub

    Private WithEvents waveOutDevice As IWavePlayer
    Private volumeStream As WaveStream
    Private Sub waveOutDevice_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOutDevice.PlaybackStopped
        If e.Exception IsNot Nothing Then
            Tracer.Default.TraceMessage(e.Exception.Message & vbCrLf & e.Exception.StackTrace.ToString)
        End If
        ' A device stop raises Stop(), which flags every play, stops the device and empties
        ' m_threads.
        Me.Stop()
        RaiseEvent Completed(Me, New EventArgs(Of Int32))
    End Sub

    Private Sub PlayOnThread(ByVal obj As Object)
        Dim parm As MutableTuple(Of Int32, Object, Boolean) = obj
        Try
            ' The runtime type of Item2 picks the path: a SoundEffectInstance plays here, and a
            ' WaveStream goes to PlayNonXnb.
            If TypeOf parm.Item2 Is SoundEffectInstance Then
                Dim s As SoundEffectInstance = parm.Item2
                s.Play()

                ' The exit condition matches the NAudio path: not playing and flagged by Stop.
                While (s.State = SoundState.Playing) Or Not parm.Item3
                    Thread.Sleep(100)
                End While

                RaiseEvent Completed(Me, New EventArgs(Of Int32)(parm.Item1))
            ElseIf TypeOf parm.Item2 Is WaveStream Then
                PlayNonXnb(parm.Item1, parm.Item2, parm)
            End If


        Catch ex As Exception
            Tracer.Default.TraceMessage(ex.Message & vbCrLf & ex.StackTrace.ToString)
        End Try
    End Sub

    Public Property Instance As SoundEffectInstance

    Public ReadOnly Property IsXnaFormat As Boolean
        Get
            ' An object made with only a name and file name, and not yet loaded, has neither
            ' source and lands here.
            If Me.Instance Is Nothing And Me.waveOutDevice Is Nothing Then
                Tracer.Default.TraceMessage("Invalid AudioObject source.")

                Throw New ArgumentException("Invalid AudioObject source.")
            Else
                Return Not Instance Is Nothing
            End If
        End Get
    End Property
End Class
