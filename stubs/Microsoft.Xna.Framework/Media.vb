' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework.Media): videos without pictures or
' sound. A video has a size and a length; a player runs through that length and hands out a blank
' texture of the video's size.
Imports System.Globalization
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework.Media

    Public NotInheritable Class Video
        Friend ReadOnly Width As Integer
        Friend ReadOnly Height As Integer
        Friend ReadOnly Duration As TimeSpan
        Friend ReadOnly GraphicsDevice As GraphicsDevice

        Private Sub New(device As GraphicsDevice, width As Integer, height As Integer, duration As TimeSpan)
            GraphicsDevice = device
            Me.Width = width
            Me.Height = height
            Me.Duration = duration
        End Sub

        ''' <summary>
        ''' The asset's bytes may hold the text "width height seconds" (e.g. "640 480 12.5"); any other
        ''' content gives a 1 by 1 video of no length.
        ''' </summary>
        Friend Shared Function FromBytes(device As GraphicsDevice, data As Byte()) As Video
            Dim parts = Text.Encoding.ASCII.GetString(data).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim width, height As Integer
            Dim seconds As Double
            If parts.Length = 3 AndAlso Integer.TryParse(parts(0), width) AndAlso Integer.TryParse(parts(1), height) AndAlso
               Double.TryParse(parts(2), NumberStyles.Float, CultureInfo.InvariantCulture, seconds) AndAlso
               width > 0 AndAlso height > 0 AndAlso seconds >= 0 Then
                Return New Video(device, width, height, TimeSpan.FromSeconds(seconds))
            End If
            Return New Video(device, 1, 1, TimeSpan.Zero)
        End Function
    End Class

    ''' <summary>Plays a video by the clock: Playing until its length has passed (looping if IsLooped).</summary>
    Public NotInheritable Class VideoPlayer
        Implements IDisposable

        Private ReadOnly m_clock As New Stopwatch()
        Private m_video As Video
        Private m_state As MediaState = MediaState.Stopped
        Private m_texture As Texture2D

        Public Property IsLooped As Boolean
        ''' <summary>
        ''' IsMuted and Volume are only stored, because the stub produces no sound.
        ''' </summary>
        Public Property IsMuted As Boolean
        Public Property Volume As Single = 1.0F

        Public ReadOnly Property State As MediaState
            Get
                SyncLock m_clock
                    If m_state = MediaState.Playing AndAlso Not IsLooped AndAlso m_clock.Elapsed >= m_video.Duration Then
                        m_state = MediaState.Stopped
                        m_clock.Reset()
                    End If
                    Return m_state
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property PlayPosition As TimeSpan
            Get
                SyncLock m_clock
                    If m_video Is Nothing OrElse State = MediaState.Stopped Then Return TimeSpan.Zero
                    If m_video.Duration <= TimeSpan.Zero Then Return TimeSpan.Zero
                    Return TimeSpan.FromTicks(m_clock.Elapsed.Ticks Mod m_video.Duration.Ticks)
                End SyncLock
            End Get
        End Property

        Public Sub Play(video As Video)
            If video Is Nothing Then Throw New ArgumentNullException("video")
            SyncLock m_clock
                If video IsNot m_video Then m_texture = Nothing
                m_video = video
                m_state = MediaState.Playing
                m_clock.Restart()
            End SyncLock
        End Sub

        Public Sub Pause()
            SyncLock m_clock
                If State = MediaState.Playing Then
                    m_state = MediaState.Paused
                    m_clock.Stop()
                End If
            End SyncLock
        End Sub

        Public Sub [Resume]()
            SyncLock m_clock
                If m_state = MediaState.Paused Then
                    m_state = MediaState.Playing
                    m_clock.Start()
                End If
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock m_clock
                m_state = MediaState.Stopped
                m_clock.Reset()
            End SyncLock
        End Sub

        ''' <summary>The current frame: a blank texture of the video's size.</summary>
        Public Function GetTexture() As Texture2D
            SyncLock m_clock
                If m_video Is Nothing Then Throw New InvalidOperationException("The player has no video.")
                ' Every call for one video returns the same blank texture, whereas XNA returns the
                ' current decoded frame.
                If m_texture Is Nothing Then m_texture = New Texture2D(m_video.GraphicsDevice, m_video.Width, m_video.Height)
                Return m_texture
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            m_texture = Nothing
        End Sub
    End Class

    Public Enum MediaState
        Stopped = 0
        Playing = 1
        Paused = 2
    End Enum

End Namespace
