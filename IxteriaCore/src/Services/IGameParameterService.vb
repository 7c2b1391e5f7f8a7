Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Storage
Imports Microsoft.Xna.Framework.Media
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Graphics.Effects
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.Foundation.Diagnostics

Namespace Services

    ''' <summary>
    ''' Carries the settings a game package loads, such as name, author, window size and Fps,
    ''' alongside runtime state such as loaded fonts, textures, audio, effects, sprite batches,
    ''' global status and load progress.
    ''' </summary>
    Public Interface IGameParameterService

        Property Name As String
        Property Author As String
        Property WindowHeight As Integer
        Property WindowWidth As Integer
        Property GameContentRoot As String
        Property GlobalStatus As Dictionary(Of String, Object)
        ReadOnly Property Game As Game

        Property LastScreenShot As RenderTarget2D

        Property GPUAccelerationEnabled As Boolean
        ''' <summary>
        ''' This is Long here, while GamePackageBase.Fps is Integer, so copying between them widens
        ''' safely.
        ''' </summary>
        Property Fps As Long
        Property LoadProgress As Integer

        ''' <summary>
        ''' Sprite batches are kept by string key, like the resource dictionaries below.
        ''' </summary>
        Property SpriteBatchs As Dictionary(Of String, SpriteBatch)

        Property Fonts As Dictionary(Of String, FontObject)
        Property Textures As Dictionary(Of String, Texture2DObject)
        Property Audios As Dictionary(Of String, AudioObject)
        Property Effects As Dictionary(Of String, EffectBase)

        ReadOnly Property Graphics As GraphicsDeviceManager

        ReadOnly Property IsHiDefSupported As Boolean
        Property GameTracer As Tracer

        Sub BeginTakeScreenShot()

        Sub EndTakeScreenShot()

    End Interface

End Namespace
