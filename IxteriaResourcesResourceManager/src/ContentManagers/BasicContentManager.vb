Imports System.IO
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Resources.ResourceManager

Namespace Global.Ixteria.Resources.ContentManagers
    ''' <summary>
    ''' Content manager over files under RootDirectory. Asset names carry their own extension
    ''' ("Images\Hero.xnb"), so none is added. The Load functions wrap the loaded content in
    ''' resource objects named after the file name without its extension.
    ''' </summary>
    Public Class BasicContentManager
        Inherits ContentManager

        Public Sub New(serviceProvider As IServiceProvider)
            MyBase.New(serviceProvider)
        End Sub

        Public Sub New(serviceProvider As IServiceProvider, rootDirectory As String)
            MyBase.New(serviceProvider, rootDirectory)
        End Sub

        ''' <summary>
        ''' ContentManager.Load reads assets through this stream. The name is joined to
        ''' RootDirectory unchanged, so it must carry its own extension, and a missing file throws
        ''' from File.OpenRead.
        ''' </summary>
        Protected Overrides Function OpenStream(assetName As String) As Stream
            Return File.OpenRead(Path.Combine(RootDirectory, assetName))
        End Function

        ''' <summary>
        ''' Checks the same path that OpenStream opens, without opening the file.
        ''' </summary>
        Public Overridable Function Exists(assetName As String) As Boolean
            Return File.Exists(Path.Combine(RootDirectory, assetName))
        End Function

        ''' <summary>
        ''' Returns the raw bytes straight from the file, bypassing the content pipeline and its
        ''' cache.
        ''' </summary>
        Public Function LoadAllBytes(assetName As String) As Byte()
            Using stream = OpenStream(assetName), ms As New MemoryStream
                stream.CopyTo(ms)
                Return ms.ToArray
            End Using
        End Function

        ''' <summary>
        ''' StreamReader picks the encoding from a byte order mark, else UTF-8. Disposing the reader
        ''' also closes the file stream.
        ''' </summary>
        Public Function LoadAllText(assetName As String) As String
            Using reader As New StreamReader(OpenStream(assetName))
                Return reader.ReadToEnd
            End Using
        End Function

        ''' <summary>
        ''' Load(Of T) caches by asset name, so repeated calls wrap the same texture in new objects.
        ''' For example, "Images\Hero.xnb" is named "Hero".
        ''' </summary>
        Public Function LoadTexture2D(assetName As String) As Texture2DObject
            Return New Texture2DObject(Path.GetFileNameWithoutExtension(assetName), assetName, Load(Of Texture2D)(assetName))
        End Function

        Public Function LoadSpriteFont(assetName As String) As FontObject
            Return New FontObject(Path.GetFileNameWithoutExtension(assetName), assetName, Load(Of SpriteFont)(assetName))
        End Function

        Public Function LoadAudio(assetName As String) As AudioObject
            Return New AudioObject(Path.GetFileNameWithoutExtension(assetName), assetName, Load(Of SoundEffect)(assetName))
        End Function
    End Class
End Namespace
