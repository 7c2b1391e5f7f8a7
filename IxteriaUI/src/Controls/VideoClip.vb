' Plays XNA video inside an Image control. Initialize creates a VideoPlayer, and while it plays,
' each Draw copies the player's current frame into Foreground. IsLooped, IsMuted and Volume are
' kept in a dictionary as well as on the player, so values set before Initialize are copied onto
' the new player by property name. Each Play overload sets a begin flag, and Update raises
' Completed when it next sees the player Stopped; Stop raises Completed directly.
#Region "Imports"

Imports Ixteria.UI.Metadata
Imports Ixteria.Resources.ResourceManager
Imports Microsoft.Xna.Framework.Media
Imports Microsoft.Xna.Framework

#End Region

Namespace Controls
    ''' <summary>
    ''' An image ui control which can play video
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VideoClip
        Inherits Image

#Region "Fields"

        ''' <summary>
        ''' Raised by Stop, and by Update when the player is found stopped after a Play; both pass a
        ''' new empty EventArgs.
        ''' </summary>
        Public Event Completed(sender As Object, e As EventArgs)
        ''' <summary>
        ''' Holds IsLooped, IsMuted and Volume for reads made while PlayerReady is False; every
        ''' setter also writes here, and to the player once it exists, with a video or not.
        ''' </summary>
        Private m_parameters As New Dictionary(Of String, Object)
        ''' <summary>
        ''' Set by every Play overload and cleared by Update after it raises Completed, so a player
        ''' that was never started does not report completion.
        ''' </summary>
        Private m_beginPlay As Boolean = False
        ''' <summary>
        ''' Nothing until Initialize runs; this control owns it and stops and disposes it in
        ''' Dispose.
        ''' </summary>
        Private m_videoPlayer As VideoPlayer

#End Region

#Region "Properties"

        <XamlAware(IsPlainType:=False, ElementName:="Video", Initializer:=GetType(VideoObjectConverter))> Public Property Video As VideoObject

        ''' <summary>
        ''' Without a player this returns the enumeration's default value rather than a real
        ''' playback state.
        ''' </summary>
        Public ReadOnly Property Status As MediaState
            Get
                If m_videoPlayer IsNot Nothing Then Return m_videoPlayer.State
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' True only when both the player and a Video exist; the getters and the parameterless
        ''' playback methods test it, while the Play overloads that take a video do not.
        ''' </summary>
        Public ReadOnly Property PlayerReady As Boolean
            Get
                If m_videoPlayer Is Nothing OrElse Me.Video Is Nothing Then Return False
                Return True
            End Get
        End Property

        <XamlAware(IsPlainType:=True, ElementName:="IsLooped")> Public Property IsLooped As Boolean
            Get
                ' A player without a Video still gets every write, but reads fall back to the
                ' dictionary, which matches because each setter writes both places.
                If PlayerReady Then
                    Return m_videoPlayer.IsLooped
                End If
                Return GetInternalParameter(Of Boolean)("IsLooped")
            End Get
            Set(value As Boolean)
                If m_videoPlayer IsNot Nothing Then
                    m_videoPlayer.IsLooped = value
                End If
                SetInternalParameter("IsLooped", value)
            End Set
        End Property

        <XamlAware(IsPlainType:=True, ElementName:="IsMuted")> Public Property IsMuted As Boolean
            Get
                If PlayerReady Then
                    Return m_videoPlayer.IsMuted
                End If
                Return GetInternalParameter(Of Boolean)("IsMuted")
            End Get
            Set(value As Boolean)
                If m_videoPlayer IsNot Nothing Then
                    m_videoPlayer.IsMuted = value
                End If
                SetInternalParameter("IsMuted", value)
            End Set
        End Property

        <XamlAware(IsPlainType:=True, ElementName:="Volume")> Public Property Volume As Single
            Get
                If PlayerReady Then
                    Return m_videoPlayer.Volume
                End If
                ' A Volume that was never set reads as whatever ModuleTypeSystem.Default gives for
                ' Single, and that value is then stored.
                Return GetInternalParameter(Of Single)("Volume")
            End Get
            Set(value As Single)
                If m_videoPlayer IsNot Nothing Then
                    m_videoPlayer.Volume = value
                End If
                SetInternalParameter("Volume", value)
            End Set
        End Property

        Public ReadOnly Property PlayPosition As TimeSpan
            Get
                If PlayerReady Then
                    Return m_videoPlayer.PlayPosition
                End If
                Return Nothing
            End Get
        End Property

#End Region

#Region "Methods"

        Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            ' The generated name joins the type name with a new GUID's bytes through
            ' BytesToString, so unnamed clips get GUID-based names.
            Me.Name = Me.GetType.Name & "_" & Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid.ToByteArray)
            Me.SizeMode = SizeMode.Normal
        End Sub

        Sub New(Name As String, Parent As UIElementBase)
            MyBase.New(Name, Parent)
            Me.SizeMode = SizeMode.Normal
        End Sub

#Region "Playback Manage"

        ''' <summary>
        ''' Play Current Video Object
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Sub Play()
            If PlayerReady Then
                m_beginPlay = True
                ' Any current playback is ended before the video is started again.
                m_videoPlayer.Stop()
                m_videoPlayer.Play(Me.Video.Video)
            End If
        End Sub

        ''' <summary>
        ''' Play a new video
        ''' </summary>
        ''' <param name="v">Video object to play</param>
        ''' <remarks></remarks>
        Public Overloads Sub Play(v As Video)
            ' There is no PlayerReady check here, so Initialize must already have created the
            ' player; the given video replaces Video before it plays.
            m_beginPlay = True
            m_videoPlayer.Stop()
            Me.Video = New VideoObject With {.Video = v}
            m_videoPlayer.Play(Me.Video.Video)
        End Sub

        ''' <summary>
        ''' Play a new video
        ''' </summary>
        ''' <param name="v">Video object to play</param>
        ''' <remarks></remarks>
        Public Overloads Sub Play(v As VideoObject)
            m_beginPlay = True
            m_videoPlayer.Stop()
            Me.Video = v
            m_videoPlayer.Play(Me.Video.Video)
        End Sub

        ''' <summary>
        ''' Stop the current video 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub [Stop]()
            If PlayerReady Then
                m_videoPlayer.Stop()
                RaiseEvent Completed(Me, New EventArgs)
            End If
        End Sub

        ''' <summary>
        ''' Continue to play after pause
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub [Resume]()
            If PlayerReady Then
                m_videoPlayer.Resume()
            End If
        End Sub

        ''' <summary>
        ''' To hang out the player
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Pause()
            If PlayerReady Then
                m_videoPlayer.Pause()
            End If
        End Sub

#End Region

#Region "Overrides"

        Protected Overrides Sub Initialize()
            ' The player exists before the base initialization runs, and takes the settings made
            ' before it existed.
            m_videoPlayer = New VideoPlayer
            For Each setting In m_parameters
                ' CallByName assigns each stored value to the VideoPlayer property named by its
                ' key, so the keys must match those property names exactly.
                CallByName(m_videoPlayer, setting.Key, CallType.Let, setting.Value)
            Next
            MyBase.Initialize()
        End Sub

        Public Overrides Sub Draw(ByVal SpriteBatch As Microsoft.Xna.Framework.Graphics.SpriteBatch)
            If m_videoPlayer IsNot Nothing AndAlso m_videoPlayer.State = MediaState.Playing Then
                ' Foreground changes only while Playing, so a paused or stopped clip keeps showing
                ' the last frame fetched.
                Me.Foreground = m_videoPlayer.GetTexture
            End If
            MyBase.Draw(SpriteBatch)
        End Sub

        Public Overrides Sub Update(gameTime As GameTime)
            ' This is polled each frame: the first Update after a Play that finds the player
            ' Stopped raises Completed and clears the flag.
            If PlayerReady AndAlso m_beginPlay AndAlso m_videoPlayer.State = MediaState.Stopped Then
                RaiseEvent Completed(Me, New EventArgs)
                m_beginPlay = False
            End If
            MyBase.Update(gameTime)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not (m_videoPlayer Is Nothing) Then
                m_videoPlayer.Stop()
                m_videoPlayer.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

#End Region

#End Region

#Region "Private"

        ''' <summary>
        ''' Adds the key or overwrites it, so each setting keeps only its latest value.
        ''' </summary>
        Private Sub SetInternalParameter(Of T)(key As String, value As T)
            If m_parameters.ContainsKey(key) Then
                m_parameters(key) = value
            Else
                m_parameters.Add(key, value)
            End If
        End Sub

        Private Function GetInternalParameter(Of T)(key As String) As T
            If m_parameters.ContainsKey(key) Then
                Return Common.Helper.ModuleTypeSystem.GenericCast(Of Object, T)(m_parameters.Item(key))
            End If
            ' A missing key is filled with the default and stored, so Initialize will later copy
            ' that default onto the player as well.
            Dim value = Common.Helper.ModuleTypeSystem.Default(Of T)()
            SetInternalParameter(Of T)(key, value)
            Return value
        End Function

#End Region

    End Class
End Namespace
