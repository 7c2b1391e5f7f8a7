' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework.Content): a content manager with no
' content pipeline. An asset's stream holds the asset's own data: an image (PNG, JPEG, BMP, GIF)
' for a Texture2D, a PCM WAV for a SoundEffect, any bytes for a SpriteFont (a stand-in font) or an
' Effect, and for a Video optionally the text "width height seconds".
Imports System.IO
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Media

Namespace Microsoft.Xna.Framework.Content

    Public Class ContentManager
        Implements IDisposable

        Private ReadOnly m_serviceProvider As IServiceProvider
        Private ReadOnly m_loadedAssets As New Dictionary(Of String, Object)

        Public Sub New(serviceProvider As IServiceProvider)
            Me.New(serviceProvider, String.Empty)
        End Sub

        Public Sub New(serviceProvider As IServiceProvider, rootDirectory As String)
            If serviceProvider Is Nothing Then Throw New ArgumentNullException("serviceProvider")
            If rootDirectory Is Nothing Then Throw New ArgumentNullException("rootDirectory")
            m_serviceProvider = serviceProvider
            Me.RootDirectory = rootDirectory
        End Sub

        ''' <summary>
        ''' As an auto-property this accepts Nothing and can be changed after assets are loaded.
        ''' XNA's RootDirectory setter throws ArgumentNullException for Nothing and
        ''' InvalidOperationException once any asset has been loaded.
        ''' </summary>
        Public Property RootDirectory As String

        Public ReadOnly Property ServiceProvider As IServiceProvider
            Get
                Return m_serviceProvider
            End Get
        End Property

        ''' <summary>
        ''' The asset loaded before under this name, or a new one read from OpenStream(assetName).
        ''' </summary>
        Public Overridable Function Load(Of T)(assetName As String) As T
            If String.IsNullOrEmpty(assetName) Then Throw New ArgumentNullException("assetName")
            Dim asset As Object = Nothing
            If m_loadedAssets.TryGetValue(assetName, asset) Then
                If TypeOf asset Is T Then Return DirectCast(asset, T)
                Throw New ContentLoadException(String.Format("Error loading ""{0}"". The asset was loaded before as {1}, not {2}.", assetName, asset.GetType(), GetType(T)))
            End If
            Using stream = OpenStream(assetName)
                asset = ReadAsset(Of T)(assetName, stream)
            End Using
            m_loadedAssets.Add(assetName, asset)
            Return DirectCast(asset, T)
        End Function

        ''' <summary>
        ''' RootDirectory\assetName.xnb (either slash separates folders); a missing file throws
        ''' ContentLoadException.
        ''' </summary>
        Protected Overridable Function OpenStream(assetName As String) As Stream
            Dim path = IO.Path.Combine(RootDirectory, assetName & ".xnb").Replace("\"c, IO.Path.DirectorySeparatorChar)
            Try
                Return File.OpenRead(path)
            Catch ex As Exception When TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is DirectoryNotFoundException
                Throw New ContentLoadException(String.Format("Error loading ""{0}"". File not found.", assetName), ex)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
                Throw New ContentLoadException(String.Format("Error loading ""{0}"". {1}", assetName, ex.Message), ex)
            End Try
        End Function

        Private Function ReadAsset(Of T)(assetName As String, stream As Stream) As Object
            If stream Is Nothing Then Throw New ContentLoadException(String.Format("Error loading ""{0}"". File not found.", assetName))
            Dim device As GraphicsDevice = Nothing
            Dim deviceService = TryCast(m_serviceProvider.GetService(GetType(IGraphicsDeviceService)), IGraphicsDeviceService)
            If deviceService IsNot Nothing Then device = deviceService.GraphicsDevice
            Dim type = GetType(T)
            Try
                If type Is GetType(Texture2D) OrElse type Is GetType(Texture) Then Return Texture2D.FromStream(device, stream)
                If type Is GetType(SoundEffect) Then Return SoundEffect.FromStream(stream)
                If type Is GetType(SpriteFont) Then Return New SpriteFont()
                If type Is GetType(Effect) Then Return New Effect(device, ReadAllBytes(stream))
                If type Is GetType(Video) Then Return Video.FromBytes(device, ReadAllBytes(stream))
            Catch ex As Exception When Not TypeOf ex Is ContentLoadException
                Throw New ContentLoadException(String.Format("Error loading ""{0}"". {1}", assetName, ex.Message), ex)
            End Try
            Throw New ContentLoadException(String.Format("Error loading ""{0}"". Cannot find a reader for {1}.", assetName, type))
        End Function

        Private Shared Function ReadAllBytes(stream As Stream) As Byte()
            Using buffer As New MemoryStream()
                stream.CopyTo(buffer)
                Return buffer.ToArray()
            End Using
        End Function

        ''' <summary>Disposes the loaded assets and forgets them.</summary>
        Public Overridable Sub Unload()
            For Each asset In m_loadedAssets.Values.OfType(Of IDisposable)()
                asset.Dispose()
            Next
            m_loadedAssets.Clear()
        End Sub

        ''' <summary>
        ''' In this stub, Dispose only unloads, so Load still works on a disposed manager. XNA's
        ''' ContentManager throws ObjectDisposedException from Load after Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Unload()
        End Sub

    End Class

    <Serializable>
    Public Class ContentLoadException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

End Namespace
