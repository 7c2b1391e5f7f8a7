' Renders a string once into an off-screen render target and keeps the result as a texture that
' callers can draw and sample. The constructors gather the text, font, area size, colour, effect
' and background, and create a render target of that size. GenerateTexture then draws the string
' at the top-left corner and wraps the target in a Texture2DObject. TextTexture renders again when
' no texture is held, ColorData reads the pixels once and keeps them, and RenderRect places the
' rendered size at Location.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.UI.Effects
Imports Ixteria.UI.Styles
Imports Ixteria.Common.Helper

Namespace Controls
    Public Class TextContainerBase
        ''' <summary>
        ''' 照片
        ''' </summary>
        ''' <remarks></remarks>
        Protected _ColorData() As Color
        ''' <summary>
        ''' 字体的宽高
        ''' </summary>
        ''' <remarks></remarks>
        Protected _Size As Vector2
        ''' <summary>
        ''' 文字的颜色
        ''' </summary>
        ''' <remarks></remarks>
        Protected _TextColor As Color = Color.White
        ''' <summary>
        ''' 渲染好的文字
        ''' </summary>
        ''' <remarks></remarks>
        Protected _TextTexture As Texture2DObject
        ''' <summary>
        ''' Surface the text is drawn into; GenerateTexture assigns this object as the Texture of
        ''' _TextTexture instead of creating a separate texture.
        ''' </summary>
        Protected RenderTarget As RenderTarget2D
        Protected game As Microsoft.Xna.Framework.Game
#Region "public 字段"
        Private _Location As Vector2
        Private _TextStyle As TextStyle
        ''' <summary>
        ''' 显示的文字
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Text As String
        ''' <summary>
        ''' 特效
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly TextEffect As WpfEffectBase
        ''' <summary>
        ''' 背景
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Background As Texture2DObject
        ''' <summary>
        ''' 字体
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Font As SpriteFont
#End Region
        Public Property Location As Vector2
            Get
                Return _Location
            End Get
            Set(ByVal value As Vector2)
                _Location = value
            End Set
        End Property
        Public Property TextStyle As TextStyle
            Get
                Return _TextStyle
            End Get
            Set(ByVal value As TextStyle)
                _TextStyle = value
            End Set
        End Property
#Region "构造函数"
        ''' <summary>
        ''' 创建一个新的实例
        ''' </summary>
        ''' <param name="g">父组件</param>
        ''' <param name="Text">渲染的文字</param>
        ''' <param name="style">字体的样式</param>
        ''' <param name="Size">字体的宽高</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal g As Game, Text As String, ByVal Size As Vector2, style As TextStyle)
            ' The style's font, colour, effect and background go to the full constructor, which
            ' renders the texture before the style is stored here.
            Me.New(g, Text, style.Font, Size, style.TextColor, style.TextEffect, style.Background)
            If style Is Nothing Then style = New TextStyle
            ' Kept for callers; GenerateTexture reads the individual fields, not this style.
            TextStyle = style
        End Sub

        ''' <summary>
        ''' 创建一个新的实例
        ''' </summary>
        ''' <param name="g">父容器</param>
        ''' <param name="Text">渲染的文字</param>
        ''' <param name="Font">字体</param>
        ''' <param name="Size">制定渲染的区域大小</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal g As Game, Text As String, ByVal Font As SpriteFont, ByVal Size As Vector2, Optional IsGenerate As Boolean = True)
            Me.Text = Text
            Me.Font = Font
            Me.game = g
            _Size = Size
            ' The target is created once per instance at the requested size, with the Single width
            ' and height rounded to whole pixels.
            RenderTarget = New RenderTarget2D(g.GraphicsDevice, _Size.X, _Size.Y, False, SurfaceFormat.Color, DepthFormat.None)
            ' Passing False defers rendering so that colour, effect and background can be set
            ' first, as the next constructor does.
            If IsGenerate Then GenerateTexture()
        End Sub

        ''' <summary>
        ''' 创建一个新的实例
        ''' </summary>
        ''' <param name="g">父容器</param>
        ''' <param name="Text">渲染的文字</param>
        ''' <param name="Font">字体</param>
        ''' <param name="Size">制定渲染的区域大小</param>
        ''' <param name="TextColor">文字的颜色</param>
        ''' <param name="TextEffect">特效</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal g As Game, Text As String, ByVal Font As SpriteFont, ByVal Size As Vector2, ByVal TextColor As Color, Optional TextEffect As WpfEffectBase = Nothing, _
                       Optional Background As Texture2DObject = Nothing)
            ' Chains with IsGenerate False so the text is drawn only once, after TextEffect and
            ' the colour are in place; otherwise the first render would use default white and no
            ' effect.
            Me.New(g, Text, Font, Size, False)
            Me.TextEffect = TextEffect
            _TextColor = TextColor
            Me.Background = Background
            GenerateTexture()
        End Sub
#End Region
#Region "函数"
        ''' <summary>
        ''' 生成文字
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub GenerateTexture()
            ' Drawing goes to the off-screen target, which is cleared to transparent so that only
            ' the glyphs carry alpha.
            game.GraphicsDevice.SetRenderTarget(RenderTarget)
            game.GraphicsDevice.Clear(Color.Transparent)
            Dim SpriteBatch As SpriteBatch
            ' With no font nothing is drawn, but the cleared, fully transparent target is still
            ' wrapped below.
            If Font IsNot Nothing Then
                SpriteBatch = New SpriteBatch(game.GraphicsDevice)
                '如果要使用特效
                If TextEffect IsNot Nothing Then
                    ' Parameters are updated once with a zero-elapsed GameTime, because the text
                    ' is rendered a single time rather than every frame.
                    TextEffect.UpdataParameters(New GameTime)
                    SpriteBatch.Begin(SpriteSortMode.Deferred, BlendState.AlphaBlend, Nothing, Nothing, Nothing, TextEffect.Effect)
                Else
                    SpriteBatch.Begin(SpriteSortMode.Deferred, BlendState.AlphaBlend)
                End If
                ' The string is drawn at the target's origin without wrapping, so text larger than
                ' the target is cut off at its edges.
                SpriteBatch.DrawString(Font, Text, Vector2.Zero, _TextColor)
                SpriteBatch.End()
            End If
            ' The back buffer is restored before the target is used as a texture, because a render
            ' target cannot be sampled while it is still bound.
            game.GraphicsDevice.SetRenderTarget(Nothing)
            _TextTexture = New Texture2DObject With {.Texture = RenderTarget}
            ' From here on, Size reports the texture's size rather than the size that was passed
            ' in.
            _Size = _TextTexture.Size
        End Sub

        ''' <summary>
        ''' 获取到字体的颜色数组
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function GetColorData() As Color()
            Dim colors() As Color = Nothing
            ' Returns Nothing when no texture exists yet; unlike TextTexture, this does not
            ' generate one.
            If _TextTexture IsNot Nothing Then
                colors = _TextTexture.GetData(Of Color)()
            End If
            Return colors
        End Function

#End Region

#Region "属性"
        ''' <summary>
        ''' 获取字体的颜色数组
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable ReadOnly Property ColorData As Color()
            Get
                ' Computed on first access; a Nothing result is not kept, so later reads try again
                ' until a texture exists.
                If _ColorData Is Nothing Then
                    _ColorData = GetColorData()
                End If
                Return _ColorData
            End Get
        End Property
        ''' <summary>
        ''' 获取译文本的绘制边框
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property RenderRect As Rectangle
            Get
                ' The implicit conversion rounds the Single values: Location (10.6, 4.2) with size
                ' (120.5, 30) gives X 11, Y 4, width 120 (halves round to even) and height 30.
                Return New Rectangle(Location.X, Location.Y, _Size.X, _Size.Y)
            End Get
        End Property
        ''' <summary>
        ''' 获取或者设置文字占用的区域
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Size As Vector2
            Get
                Return _Size
            End Get
            Protected Set(ByVal value As Vector2)
                _Size = value
            End Set
        End Property
        ''' <summary>
        ''' 获取文字的颜色
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TextColor As Color
            Get
                Return _TextColor
            End Get
        End Property
        ''' <summary>
        ''' 获取或者设置文字纹理
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TextTexture As Texture2DObject
            Get
                ' Renders lazily when no texture is held, for example after a subclass sets it to
                ' Nothing through the protected setter.
                If _TextTexture Is Nothing Then
                    GenerateTexture()
                End If
                Return _TextTexture
            End Get
            Protected Set(ByVal value As Texture2DObject)
                _TextTexture = value
            End Set
        End Property
#End Region
    End Class
End Namespace
