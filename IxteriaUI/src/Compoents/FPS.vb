Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.GamerServices
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input
Imports Microsoft.Xna.Framework.Media
Imports Ixteria.Graphics
Imports System.Reflection
Imports Ixteria.Resources.ContentManagers

''' <summary>
''' 帧率显示
''' </summary>
Namespace Compoents
''' <summary>
''' Draws the frame rate counted over the last whole second in the top-left corner, using a font
''' embedded in this assembly.
''' </summary>
Public Class FPS
    Inherits DrawableGameComponent

    ' Content
    Private content As ResourceStreamContentManager
    Private _ContentRoot As String

    ' Timing
    Private elapsedTime As TimeSpan
    Private frameCounter As Integer
    Private frameRate As Integer

    ' Drawing
    Private spriteBatch As SpriteBatch
    Private spriteFont As SpriteFont

    Public Sub New(ByVal game As Game, ByVal spriteBatch As SpriteBatch)
        MyBase.New(game)
        ' Set up the draw order. Drawn on top of everything.
        Me.DrawOrder = Integer.MaxValue

        frameRate = 0
        frameCounter = 0
        elapsedTime = TimeSpan.Zero

        ' Load content
        _ContentRoot = GetType(FPS).Assembly.GetName().Name
        ' Content is read from this assembly's embedded resources, with the assembly name as root.
        content = New ResourceStreamContentManager(game.Services, _ContentRoot, GetType(FPS).Assembly)
        LoadGraphicsContent(True)


        ' Save reference to spriteBatch.
        ' Normally you would create this spriteBatch in this class,
        ' but since we draw so much text, it's better to share the same
        ' spriteBatch to reduce state changes.
        Me.spriteBatch = spriteBatch
    End Sub


    ''' <summary>
    ''' 绘制帧率
    ''' </summary>
    ''' <param name="gameTime">游戏时间</param>
    Public Overrides Sub Draw(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        ' Update the frame rate counters
        elapsedTime += gameTime.ElapsedGameTime
        ' The time past one second is kept, so 1.02 s carries 0.02 s into the next window. The
        ' figure shown stays 0 for the first second.
        If (elapsedTime > TimeSpan.FromSeconds(1)) Then
            elapsedTime -= TimeSpan.FromSeconds(1)
            frameRate = frameCounter
            frameCounter = 0
        End If
        ' Counted in Draw, so this measures rendered frames, not updates.
        frameCounter += 1

        ' Prepare the string that shows the frame rate and draw count
        Dim fpsString As String = String.Format("FPS: {0}", frameRate)

        ' The shared SpriteBatch must not already be inside Begin when this runs.
        spriteBatch.Begin()
        spriteBatch.DrawString(spriteFont, fpsString, New Vector2(20, 20), Color.White)
        spriteBatch.[End]()
    End Sub

    ''' <summary>
    ''' 加载字体
    ''' </summary>
    ''' <param name="loadAllContent"></param>
    ''' <remarks></remarks>
    Protected Sub LoadGraphicsContent(ByVal loadAllContent As Boolean)
        If (loadAllContent) Then
            ' Load fonts
            spriteFont = content.Load(Of SpriteFont)("HudFont.xnb")
        End If
    End Sub
End Class
End Namespace
