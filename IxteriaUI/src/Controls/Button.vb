' Draws a button from a skin cut into left, middle and right slices, with a tint that follows
' mouse state, then lets the content control draw its content on top. The style supplies the skin
' texture, the three source rectangles and a tint table. The mouse handlers pick a tint from that
' table, and Draw applies it scaled by opacity. Both constructors assign a style and load its skin
' before the first draw.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.UI.Compoents
Imports Ixteria.UI.Styles
Imports Ixteria.UI.Effects
Imports Ixteria.UI.Input

Namespace Controls
    Public Class Button
        Inherits ContentControl

        ''' <summary>
        ''' Current tint. It is reset to index 0 of the style's table whenever a different style is
        ''' assigned, then replaced by the mouse handlers.
        ''' </summary>
        Public Property ButtonTintColor As Color

        Private _Style As ButtonStyle
        Public Property Style As ButtonStyle
            Get
                Return _Style
            End Get
            Set(value As ButtonStyle)
                ' The comparison is by reference, so assigning the same style instance keeps the
                ' current hover or pressed tint.
                If Not _Style Is value Then
                    _Style = value
                    ButtonTintColor = Style.ButtonTintColors(0)
                End If
            End Set
        End Property

        Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            ' An unnamed button gets its type name joined to the bytes of a fresh GUID, so sibling
            ' buttons don't share a name.
            Name = Me.GetType.Name & "_" & Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid.ToByteArray)
            Me.Style = New ButtonStyle("", Game)
            Style.Skin = ResourceContentManager.LoadTexture2D("skin.xnb")
        End Sub


        Sub New(Name As String, Parent As UIElementBase, Optional StyleName As String = "Default")
            MyBase.New(Name, Parent)
            LoadStyle(StyleName)

        End Sub

        Private Sub Button_MouseEnter(sender As Object, e As Ixteria.UI.Input.MouseInputEventArgs) Handles Me.MouseEnter
            ButtonTintColor = Style.ButtonTintColors(1)
        End Sub

        Private Sub Button_MouseLeave(sender As Object, e As Ixteria.UI.Input.MouseInputEventArgs) Handles Me.MouseLeave
            ButtonTintColor = Style.ButtonTintColors(0)
        End Sub

        Private Sub Button_MouseLeftButtonDown(sender As Object, e As Ixteria.UI.Input.MouseInputEventArgs) Handles Me.MouseLeftButtonDown
            ' Pressing uses index 3 and releasing uses index 2, so after a click the tint stays at
            ' index 2 until the mouse leaves.
            ButtonTintColor = Style.ButtonTintColors(3)
        End Sub

        Private Sub Button_MouseLeftButtonUp(sender As Object, e As Ixteria.UI.Input.MouseInputEventArgs) Handles Me.MouseLeftButtonUp
            ButtonTintColor = Style.ButtonTintColors(2)
        End Sub


        Public Overrides Sub Draw(SpriteBatch As SpriteBatch)
            Dim AbsRect As Rectangle = AbsoluteBounds
            ' Multiplying a Color by a float scales all four channels, so an opacity of 0.5 halves
            ' alpha as well as RGB.
            Dim TintColor As Color = ButtonTintColor * Opacity
            SpriteBatch.Begin(SpriteSortMode.Texture, BlendState.AlphaBlend)
            SpriteBatch.Draw(Style.Skin.Texture, New Rectangle(AbsRect.X, AbsRect.Y, Style.SkinButtonLeft.Width, AbsRect.Height), New Nullable(Of Rectangle)(Style.SkinButtonLeft), TintColor, AbsoluteRotation, Orgin, SpriteEffect, 0.5)
            SpriteBatch.Draw(Style.Skin.Texture, New Rectangle(AbsRect.X + AbsRect.Width - Style.SkinButtonRight.Width, AbsRect.Y, Style.SkinButtonRight.Width, AbsRect.Height), New Nullable(Of Rectangle)(Style.SkinButtonRight), TintColor, AbsoluteRotation, Orgin, SpriteEffect, 0.5)
            ' The middle slice fills the gap between the two caps. For example, a width of 100
            ' with a 10-pixel left cap and a 12-pixel right cap gives a 78-wide middle starting at
            ' X+10.
            SpriteBatch.Draw(Style.Skin.Texture, New Rectangle(AbsRect.X + Style.SkinButtonLeft.Width, AbsRect.Y, AbsRect.Width - Style.SkinButtonLeft.Width - Style.SkinButtonRight.Width, AbsRect.Height), New Nullable(Of Rectangle)(Style.SkinButtonMiddle), TintColor, AbsoluteRotation, Orgin, SpriteEffect, 0.5)
            SpriteBatch.End()
            MyBase.Draw(SpriteBatch)
        End Sub


        ''' <summary>
        ''' The named style, with the skin embedded in this library, as the parent-only constructor
        ''' gives.
        ''' </summary>
        Private Sub LoadStyle(StyleName As String)
            Me.Style = New ButtonStyle(StyleName, Game)
            Style.Skin = ResourceContentManager.LoadTexture2D("skin.xnb")
        End Sub
    End Class
End Namespace
