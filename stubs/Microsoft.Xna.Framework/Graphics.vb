' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework.Graphics): a plain graphics device that
' renders nothing, sprite batches that accept their calls and draw nothing, effects that keep their
' parameters, and the state objects and enumerations the project names.
Imports System.Collections.ObjectModel

Namespace Microsoft.Xna.Framework.Graphics

    Public MustInherit Class GraphicsResource
        Implements IDisposable

        Public Property GraphicsDevice As GraphicsDevice
            Get
                Return m_graphicsDevice
            End Get
            Friend Set(value As GraphicsDevice)
                m_graphicsDevice = value
            End Set
        End Property
        Private m_graphicsDevice As GraphicsDevice

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return m_isDisposed
            End Get
        End Property
        Private m_isDisposed As Boolean

        ''' <summary>
        ''' Only sets the flag: XNA also releases the resource and raises Disposing, which this stub
        ''' never does.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_isDisposed = True
        End Sub
    End Class

    ''' <summary>A device with a back buffer of a given size; Clear fills the current render target.</summary>
    Public Class GraphicsDevice
        Implements IDisposable

        Private m_viewport As Viewport
        Private m_renderTarget As RenderTarget2D

        Friend Sub New(backBufferWidth As Integer, backBufferHeight As Integer)
            SetBackBufferSize(backBufferWidth, backBufferHeight)
        End Sub

        Friend Sub SetBackBufferSize(width As Integer, height As Integer)
            m_viewport = New Viewport(0, 0, width, height)
        End Sub

        Public ReadOnly Property Viewport As Viewport
            Get
                If m_renderTarget IsNot Nothing Then Return New Viewport(0, 0, m_renderTarget.Width, m_renderTarget.Height)
                Return m_viewport
            End Get
        End Property

        ''' <summary>Draws into the target from now on; Nothing goes back to the back buffer.</summary>
        Public Sub SetRenderTarget(renderTarget As RenderTarget2D)
            m_renderTarget = renderTarget
        End Sub

        Public Sub Clear(color As Color)
            ' With no render target set nothing is cleared, whereas XNA clears the back buffer.
            If m_renderTarget IsNot Nothing Then m_renderTarget.Fill(color)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_renderTarget = Nothing
        End Sub
    End Class

    Public Structure Viewport
        Private ReadOnly m_bounds As Rectangle

        Friend Sub New(x As Integer, y As Integer, width As Integer, height As Integer)
            m_bounds = New Rectangle(x, y, width, height)
        End Sub

        ''' <summary>The whole viewport: on a PC every pixel is title safe.</summary>
        Public ReadOnly Property TitleSafeArea As Rectangle
            Get
                Return m_bounds
            End Get
        End Property
    End Structure

    Public Class GraphicsAdapter
        Private Shared ReadOnly s_adapters As New ReadOnlyCollection(Of GraphicsAdapter)({New GraphicsAdapter()})

        Private Sub New()
        End Sub

        ''' <summary>A single adapter.</summary>
        Public Shared ReadOnly Property Adapters As ReadOnlyCollection(Of GraphicsAdapter)
            Get
                Return s_adapters
            End Get
        End Property

        ''' <summary>Only Reach is supported.</summary>
        Public Function IsProfileSupported(graphicsProfile As GraphicsProfile) As Boolean
            ' The answer depends on the profile alone, while XNA asks the adapter's hardware
            ' whether it can run that profile.
            Return graphicsProfile = GraphicsProfile.Reach
        End Function
    End Class

    Public Enum GraphicsProfile
        Reach = 0
        HiDef = 1
    End Enum

    Public Enum SurfaceFormat
        Color = 0
    End Enum

    Public Enum DepthFormat
        None = 0
    End Enum

    Public Enum SpriteSortMode
        Deferred = 0
        Immediate = 1
        Texture = 2
    End Enum

    <Flags>
    Public Enum SpriteEffects
        None = 0
    End Enum

    Public Class BlendState
        Inherits GraphicsResource

        Public Shared ReadOnly AlphaBlend As New BlendState()
        Public Shared ReadOnly Additive As New BlendState()

        Private Sub New()
        End Sub
    End Class

    Public Class SamplerState
        Inherits GraphicsResource

        Private Sub New()
        End Sub
    End Class

    Public Class DepthStencilState
        Inherits GraphicsResource

        Private Sub New()
        End Sub
    End Class

    Public Class RasterizerState
        Inherits GraphicsResource

        Private Sub New()
        End Sub
    End Class

    ''' <summary>Accepts the calls of a frame and draws nothing.</summary>
    Public Class SpriteBatch
        Inherits GraphicsResource

        Public Sub New(graphicsDevice As GraphicsDevice)
            If graphicsDevice Is Nothing Then Throw New ArgumentNullException("graphicsDevice")
            Me.GraphicsDevice = graphicsDevice
        End Sub

        ''' <summary>
        ''' None of the Begin, Draw or End overloads checks the order of calls or uses its
        ''' arguments, whereas XNA throws InvalidOperationException for a Draw before Begin, a
        ''' second Begin, or an End without Begin.
        ''' </summary>
        Public Sub Begin()
        End Sub

        Public Sub Begin(sortMode As SpriteSortMode, blendState As BlendState)
        End Sub

        Public Sub Begin(sortMode As SpriteSortMode, blendState As BlendState, samplerState As SamplerState, depthStencilState As DepthStencilState, rasterizerState As RasterizerState, effect As Effect)
        End Sub

        Public Sub Draw(texture As Texture2D, position As Vector2, color As Color)
        End Sub

        Public Sub Draw(texture As Texture2D, destinationRectangle As Rectangle, color As Color)
        End Sub

        Public Sub Draw(texture As Texture2D, destinationRectangle As Rectangle, sourceRectangle As Rectangle?, color As Color, rotation As Single, origin As Vector2, effects As SpriteEffects, layerDepth As Single)
        End Sub

        Public Sub DrawString(spriteFont As SpriteFont, text As String, position As Vector2, color As Color)
        End Sub

        Public Sub [End]()
        End Sub
    End Class

    ''' <summary>
    ''' A stand-in font with fixed cells: every character is CellWidth wide (two cells for wide East
    ''' Asian characters) and every line LineHeight high.
    ''' </summary>
    Public Class SpriteFont
        Friend Const CellWidth As Integer = 10
        Friend Const LineHeight As Integer = 20

        Private Shared ReadOnly s_characters As New ReadOnlyCollection(Of Char)(
            Enumerable.Range(32, 95).Select(Function(code) ChrW(code)).ToList())

        Friend Sub New()
        End Sub

        ''' <summary>The printable ASCII characters.</summary>
        Public ReadOnly Property Characters As ReadOnlyCollection(Of Char)
            Get
                Return s_characters
            End Get
        End Property

        ''' <summary>The widest line times the number of lines; the empty string measures zero.</summary>
        Public Function MeasureString(text As String) As Vector2
            If text Is Nothing Then Throw New ArgumentNullException("text")
            If text.Length = 0 Then Return Vector2.Zero
            Dim widest = 0
            Dim lines = text.Split(ControlChars.Lf)
            For Each line In lines
                Dim cells = 0
                For Each ch In line
                    If ch = ControlChars.Cr Then Continue For
                    ' Every character is measured, whereas XNA uses each glyph's own width and
                    ' throws ArgumentException for a character missing from the font when no
                    ' DefaultCharacter is set.
                    cells += If(AscW(ch) >= &H1100, 2, 1)
                Next
                widest = Math.Max(widest, cells)
            Next
            Return New Vector2(widest * CellWidth, lines.Length * LineHeight)
        End Function
    End Class

    ''' <summary>A stand-in effect: it keeps the values set on its parameters and applies nothing.</summary>
    Public Class Effect
        Inherits GraphicsResource

        Private ReadOnly m_parameters As New EffectParameterCollection()

        ''' <summary>
        ''' effectCode is ignored, whereas XNA builds the effect from this compiled bytecode and
        ''' throws when the code is not valid.
        ''' </summary>
        Public Sub New(graphicsDevice As GraphicsDevice, effectCode As Byte())
            Me.GraphicsDevice = graphicsDevice
        End Sub

        Protected Sub New(cloneSource As Effect)
            GraphicsDevice = cloneSource.GraphicsDevice
            m_parameters.CopyFrom(cloneSource.m_parameters)
        End Sub

        Public ReadOnly Property Parameters As EffectParameterCollection
            Get
                Return m_parameters
            End Get
        End Property

        Public Overridable Function Clone() As Effect
            Return New Effect(Me)
        End Function
    End Class

    ''' <summary>Parameters by name; a parameter is created the first time its name is used.</summary>
    Public NotInheritable Class EffectParameterCollection
        Private ReadOnly m_parameters As New Dictionary(Of String, EffectParameter)

        Friend Sub New()
        End Sub

        Default Public ReadOnly Property Item(name As String) As EffectParameter
            Get
                Dim parameter As EffectParameter = Nothing
                ' An unknown name adds a new parameter, whereas XNA's indexer gives Nothing for a
                ' name the effect does not declare.
                If Not m_parameters.TryGetValue(name, parameter) Then
                    parameter = New EffectParameter()
                    m_parameters.Add(name, parameter)
                End If
                Return parameter
            End Get
        End Property

        Friend Sub CopyFrom(source As EffectParameterCollection)
            For Each pair In source.m_parameters
                Me(pair.Key).Value = pair.Value.Value
            Next
        End Sub
    End Class

    Public NotInheritable Class EffectParameter
        Friend Value As Object

        Friend Sub New()
        End Sub

        Public Sub SetValue(value As Texture)
            Me.Value = value
        End Sub

        Public Sub SetValue(value As Single)
            Me.Value = value
        End Sub
    End Class

End Namespace
