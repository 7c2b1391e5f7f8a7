Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.UI.Metadata

Namespace Controls
    ''' <summary>
    ''' Bar with a solid background and a fill image whose width follows Value.
    ''' </summary>
    Public Class ProgressBar
        Inherits Panel

        ''' <summary>
        ''' Gets or sets the Max Value.
        ''' </summary>
        ''' <value>The Max Value.</value>
        <XamlAware(IsPlainType:=True, ElementName:="MaxValue")>
        Public Property [MaxValue] As Single = 100

        ''' <summary>
        ''' Gets or sets the Min Value.
        ''' </summary>
        ''' <value>The Min Value.</value>
        <XamlAware(IsPlainType:=True, ElementName:="MinValue")>
        Public Property [MinValue] As Single = 0

        Private m_value As Single = 0

        ''' <summary>
        ''' Gets or sets the Value.
        ''' </summary>
        ''' <value>The Value.</value>
        <XamlAware(IsPlainType:=True, ElementName:="Value")>
        Public Property Value As Single
            Get
                Return Me.m_value
            End Get
            Set(ByVal newValue As Single)
                ' Both ends are inclusive. An out-of-range value throws and leaves the stored
                ' value unchanged.
                If newValue >= Me.MinValue And newValue <= Me.MaxValue Then
                    Me.m_value = newValue
                    ' Fill width in pixels. For example, Size.X 200, MinValue 0, MaxValue 100 and
                    ' Value 25 give 200 × 25 / 100 = 50. MaxValue equal to MinValue divides by
                    ' zero, and CInt then throws on the infinite or NaN result.
                    Dim split As Single = Size.X * ((Me.Value - Me.MinValue) / (Me.MaxValue - Me.MinValue))
                    With Me.ProgressBarRectangle
                        .DrawBounds = New Rectangle(.AbsoluteBounds.X, .AbsoluteBounds.Y, CInt(split), CInt(Size.Y))
                    End With
                Else
                    Throw New ArgumentException("Invalid value for Value.")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the foreground.
        ''' </summary>
        ''' <value>The foreground.</value>
        <XamlAware(IsPlainType:=False, ElementName:="Foreground", Initializer:=GetType(Texture2DObjectConverter))>
        Public Property Foreground As Ixteria.Resources.ResourceManager.Texture2DObject
            Get
                Return ProgressBarRectangle.Foreground
            End Get
            Set(value As Ixteria.Resources.ResourceManager.Texture2DObject)
                ProgressBarRectangle.Foreground = value
                m_foregroundGiven = value IsNot Nothing
            End Set
        End Property

        ''' <summary>
        ''' True while Foreground holds a texture given to the bar, which layout keeps.
        ''' </summary>
        Private m_foregroundGiven As Boolean

        <XamlAware(IsPlainType:=False, ElementName:="Size", Initializer:=GetType(Vector2Converter))>
        Public Overrides Property Size As Microsoft.Xna.Framework.Vector2
            Get
                Return MyBase.Size
            End Get
            Set(ByVal value As Microsoft.Xna.Framework.Vector2)
                MyBase.Size = value
                ' Provide custom XamlAware Attribute.
                ProgressBarRectangle.Size = value
                Me.UpdateLayout()
            End Set
        End Property

        Private m_ForegroundColor As Color = Color.Green
        <XamlAware(IsPlainType:=False, ElementName:="ForegroundColor", Initializer:=GetType(ColorConverter))>
        Public Property ForegroundColor As Color
            Get
                Return Me.m_ForegroundColor
            End Get
            Set(value As Color)
                Me.m_ForegroundColor = value
                Me.UpdateLayout()
            End Set
        End Property

        Private m_BackgroundColor As Color = Color.Gray
        <XamlAware(IsPlainType:=False, ElementName:="BackgroundColor", Initializer:=GetType(ColorConverter))>
        Public Property BackgroundColor As Color
            Get
                Return Me.m_BackgroundColor
            End Get
            Set(value As Color)
                Me.m_BackgroundColor = value
                Me.UpdateLayout()
            End Set
        End Property

        ''' <summary>
        ''' Built with the bar, because XAML sets Value, Foreground and Size, which use it, before
        ''' Initialize runs.
        ''' </summary>
        Private Property ProgressBarRectangle As Image = New Image(Me)

        Public Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            Me.Name = Me.GetType().Name + "_" + Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid().ToByteArray())
        End Sub

        Public Sub New(Name As String, Parent As UIElementBase)
            MyBase.New(Name, Parent)
        End Sub

        ''' <summary>
        ''' Lays the fill out again for the Value set so far, now that the bar has its size; the
        ''' range, Value and colours keep what code or XAML gave them.
        ''' </summary>
        Protected Overrides Sub Initialize()
            Me.ProgressBarRectangle.Location = New Vector2(0, 0)
            Me.Value = Me.Value
            MyBase.Initialize()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Me.Children.Clear()
            ProgressBarRectangle.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Sub UpdateLayout()
            ' Textures are rebuilt only for a positive size; at zero size the previous ones stay.
            ' Foreground becomes a solid ForegroundColor texture unless one was given to the bar.
            If Size.X > 0 And Size.Y > 0 Then
                Me.Background = Ixteria.Resources.ResourceManager.Texture2DObject.GetPureColorTextureObject(BackgroundColor, CInt(Size.X), CInt(Size.Y), Game.GraphicsDevice)
            End If
            If ProgressBarRectangle.Foreground Is Nothing OrElse ProgressBarRectangle.Foreground.Texture Is Nothing Then
                If Size.X > 0 And Size.Y > 0 Then
                    ProgressBarRectangle.Foreground = Ixteria.Resources.ResourceManager.Texture2DObject.GetPureColorTextureObject(ForegroundColor, CInt(Size.X), CInt(Size.Y), Game.GraphicsDevice)
                End If
            Else
                If Size.X > 0 And Size.Y > 0 AndAlso Not m_foregroundGiven Then
                    ProgressBarRectangle.Foreground = Ixteria.Resources.ResourceManager.Texture2DObject.GetPureColorTextureObject(ForegroundColor, CInt(Size.X), CInt(Size.Y), Game.GraphicsDevice)
                End If
            End If
            MyBase.UpdateLayout()
        End Sub

        Public Overrides Sub Draw(SpriteBatch As SpriteBatch)
            MyBase.Draw(SpriteBatch)
        End Sub

    End Class
End Namespace
