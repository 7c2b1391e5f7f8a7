' Shows a rendered line of text as a UI element whose visible part is set by Progress. TextLine
' holds a TextContainerBase as Content and rebuilds it when Text changes, or, depending on its
' animations, when Size changes. Each Draw recomputes the clip from Progress and draws that left
' part of the texture at the element's absolute position. TypeTextLine records where each
' character starts as a fraction of the line width, so a partial Progress is rounded to whole
' characters instead of cutting through a glyph. Replacing Content disposes the previous texture.
Imports Ixteria.UI.Styles
Imports Ixteria.UI.Animation
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.Common.Helper

Namespace Controls

#Region "内容控件"
    Public Class TextLine
        Inherits ContentControl
        Public Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            Me.Name = Me.GetType.Name & "_" & BytesToString(Guid.NewGuid.ToByteArray)
            ' The game's text style, as a Label without one has.
            Me._TextStyle = New TextStyle(Game)
        End Sub
        Private Sub New(Name As String)
            MyBase.New(Name)
        End Sub
        Public Sub New(Name As String, Parent As UIElementBase, textStyle As TextStyle)
            MyBase.New(Name, Parent)
            Me._TextStyle = textStyle
            ' With no text, the line is sized to the first entry of the font's character list,
            ' which gives it one character's width and the font's line height.
            Me.Size = textStyle.Font.MeasureString(textStyle.Font.Characters(0).ToString)
            IsUseDrawBounds = False
        End Sub

        Public Sub New(Name As String, Parent As UIElementBase, Text As String, textStyle As TextStyle)
            MyBase.New(Name, Parent)
            Me._TextStyle = textStyle
            ' Sized first: the text is rendered at the line's size.
            Me.Size = textStyle.Font.MeasureString(Text)
            Me.Text = Text
            IsUseDrawBounds = False
        End Sub
        ''' <summary>
        ''' Fraction of the line to show; UpdateClip clamps it to 0..1 when building the clip, but
        ''' the stored value stays as set.
        ''' </summary>
        Protected _Progress As Single

        ''' <summary>
        ''' Shared with TypeTextLine, whose Text setter writes it directly.
        ''' </summary>
        Protected _Text As String
#Region "public 字段"
        ''' <summary>
        ''' Screen rectangle for the shown part; Protected Friend so that other code in the assembly
        ''' can read it.
        ''' </summary>
        Protected Friend DrawClip As Rectangle
        ''' <summary>
        ''' Source rectangle inside the rendered text texture, the same width as DrawClip.
        ''' </summary>
        Protected TextClip As Rectangle
        Private _Content As TextContainerBase
        Public Property Content As TextContainerBase
            Get
                Return _Content
            End Get
            Set(ByVal value As TextContainerBase)
                ' The text it replaces releases its render target.
                If _Content IsNot Nothing AndAlso _Content IsNot value Then _Content.TextTexture.Texture.Dispose()
                ' Assigning the same container again does not dispose it, and Nothing leaves the
                ' line empty so that Draw skips the text.
                _Content = value
            End Set
        End Property
        ''' <summary>
        ''' 字体样式
        ''' </summary>
        ''' <remarks></remarks>
        Protected _TextStyle As TextStyle
#End Region
#Region "函数"
        Public Overrides Sub Draw(SpriteBatch As SpriteBatch)
            If Visible AndAlso Content IsNot Nothing Then
                ' The clip is rebuilt every frame, so it follows moves of the element's absolute
                ' position as well as Progress changes.
                UpdateClip()
                ' Begin is called here, so the caller must pass a batch that has not been begun;
                ' the batch is ended before the base draw runs.
                If Effect IsNot Nothing Then
                    SpriteBatch.Begin(SpriteSortMode.Deferred, BlendState.AlphaBlend, Nothing, Nothing, Nothing, Effect.Effect)
                Else
                    SpriteBatch.Begin(SpriteSortMode.Deferred, BlendState.AlphaBlend)
                End If
                Dim c As Color = Color.White
                ' A colour equal to Nothing (transparent black, all components zero) counts as
                ' unset and falls back to white; either colour is then faded by Opacity.
                If (TextStyle IsNot Nothing AndAlso TextStyle.TextColor <> Nothing) Then c = TextStyle.TextColor
                If Background IsNot Nothing Then
                    ' The background fills DrawBounds whole, regardless of how much text Progress
                    ' reveals.
                    SpriteBatch.Draw(Background.Texture, DrawBounds, Color.White * Opacity)
                End If
                ' Source and destination clips have the same width and height, so the shown part
                ' is drawn at its rendered size, using the element's rotation and origin at layer
                ' depth 0.5.
                If Content.TextTexture.Texture IsNot Nothing Then SpriteBatch.Draw(Content.TextTexture.Texture, DrawClip, TextClip, c * Opacity, AbsoluteRotation, Orgin, SpriteEffect, 0.5)
                SpriteBatch.End()
            End If
            MyBase.Draw(SpriteBatch)
        End Sub
        Public Overrides Sub Update(gameTime As GameTime)
            MyBase.Update(gameTime)
        End Sub
#End Region
#Region "属性"
        ''' <summary>
        ''' The shown part of the line, from 0 (hidden) to 1 (whole).
        ''' </summary>
        Public Overridable Property Progress As Single
            Get
                Return _Progress
            End Get
            Set(value As Single)
                _Progress = value
                UpdateClip()
            End Set
        End Property
        ''' <summary>
        ''' TextClip is the left Progress part of the rendered text, and DrawClip the same width at
        ''' the line's absolute position.
        ''' </summary>
        Protected Overridable Sub UpdateClip()
            ' Example: on a 200-pixel line, Progress 0.37 shows 74 pixels, any value above 1 shows
            ' all 200, and any value below 0 shows none.
            Dim w As Integer = CInt(_Size.X * Math.Max(0.0F, Math.Min(1.0F, _Progress)))
            TextClip = New Rectangle(0, 0, w, CInt(_Size.Y))
            ' Both clips start at the left edge, so the revealed part grows rightwards from the
            ' line's start.
            DrawClip = New Rectangle(AbsoluteBounds.X, AbsoluteBounds.Y, w, CInt(_Size.Y))
        End Sub
        ''' <summary>
        ''' 文本框的大小
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Property Size As Vector2
            Get
                Return MyBase.Size
            End Get
            Set(ByVal value As Vector2)
                ' Only an actual change continues, so repeated assignments do not rebuild the
                ' container or dispose its texture.
                If _Size <> value Then
                    MyBase.Size = value
                    ' Content is rebuilt at the new size only when text exists and the animation
                    ' list is not Nothing. With an empty list it is always rebuilt; with
                    ' animations, only if one of them targets Progress. Otherwise the old texture
                    ' keeps its old size.
                    If _Text IsNot Nothing AndAlso _Animations IsNot Nothing Then
                        If _Animations.Count > 0 Then
                            If _Animations.Exists(Function(anim) anim.TargetPropertyName = "Progress") Then
                                Content = New TextContainerBase(Game, _Text, _Size, _TextStyle)
                            End If
                        Else
                            Content = New TextContainerBase(Game, _Text, _Size, _TextStyle)
                        End If
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' 文本内容
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Property Text As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                ' VB string comparison treats Nothing and the empty string as equal, so switching
                ' between those two does nothing here.
                If _Text <> value Then
                    _Text = value
                    If _Text IsNot Nothing Then
                        ' With no size yet, the measured text sets it first, as the text is
                        ' rendered at the line's size (the Size setter may build Content too).
                        If _Size = Vector2.Zero Then Size = _TextStyle.Font.MeasureString(Text)
                        ' Rendered at the current Size rather than at the text's measured width,
                        ' so longer text on a line that is already sized is cut off at the render
                        ' target's edge.
                        Content = New TextContainerBase(Game, value, Size, _TextStyle)
                    Else
                        ' Through the Content setter this disposes the previous texture, and Draw
                        ' then skips the text.
                        Content = Nothing
                    End If

                    ' New text starts fully shown unless Progress already holds a non-zero value,
                    ' such as one set by an animation.
                    If Progress = 0 Then _Progress = 1
                End If
            End Set
        End Property
        ''' <summary>
        ''' 文字样式
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TextStyle As TextStyle
            Get
                Return _TextStyle
            End Get
            Set(ByVal value As TextStyle)
                ' Only the reference is stored and Content is not rebuilt, so a new font or effect
                ' applies at the next rebuild, while Draw reads the colour from this style
                ' directly.
                If _TextStyle IsNot value Then
                    _TextStyle = value
                End If
            End Set
        End Property
#End Region
    End Class
#End Region
#Region "动画控件"
    Public Class TypeTextLine
        Inherits TextLine
        Public Sub New(Parent As UIElementBase)
            MyBase.New(Parent)
            ' GetType already returns the runtime type inside the base constructor, so this only
            ' replaces the name with one built from a second GUID.
            Me.Name = Me.GetType.Name & "_" & BytesToString(Guid.NewGuid.ToByteArray)
        End Sub
        Public Sub New(Name As String, Parent As UIElementBase, textStyle As TextStyle)
            MyBase.New(Name, Parent, textStyle)
        End Sub

        Public Sub New(Name As String, Parent As UIElementBase, Text As String, textStyle As TextStyle)
            MyBase.New(Name, Parent, Text, textStyle)
        End Sub

        ''' <summary>
        ''' Characters of the current text, filled together with _TextsLeft by the Text setter.
        ''' </summary>
        Protected _Texts() As Char
        '当前游标所在的字体位置
        Protected _TextsLeft() As Single
#Region "函数"
        ''' <summary>
        ''' Returns the line-width fraction at which the reveal stops. Example: "abc" with 10-pixel
        ''' glyphs on a 30-pixel line gives _TextsLeft of 0, 0.333 and 0.667. Progress 0.3 returns
        ''' 0, Progress 0.5 returns 0.667 (two characters), and Progress 0.8 still returns 0.667,
        ''' because the last entry marks where the final character starts.
        ''' </summary>
        Private Function GetDrawX() As Single
            Dim Result As Single = 0
            If _TextsLeft Is Nothing Then Return 0
            ' This reads index 1, so at least two entries are needed; UpdateClip checks the length
            ' before calling.
            If _Progress <= _TextsLeft(1) Then Return 0
            ' Result ends as the entry that follows the last character start Progress has passed.
            For i As Integer = 1 To _TextsLeft.Length - 1
                If _Progress > _TextsLeft(i - 1) Then Result = _TextsLeft(i)
            Next
            Return Result
        End Function
#End Region
#Region "属性"
        Public Overrides Property Progress As Single
            Get
                Return MyBase.Progress
            End Get
            Set(value As Single)
                MyBase.Progress = value
            End Set
        End Property
        ''' <summary>
        ''' Reveals whole characters only: until the line is complete the clip ends where the next
        ''' character starts.
        ''' </summary>
        Protected Overrides Sub UpdateClip()
            MyBase.UpdateClip()
            ' From Progress 1 upwards the base clip already shows the whole line, so rounding to
            ' characters applies only below 1, and only with at least two characters.
            If _Progress < 1 AndAlso _TextsLeft IsNot Nothing AndAlso _TextsLeft.Length > 1 Then
                ' Example: 0.667 of a 30-pixel line gives a clip width of 20.
                Dim w As Integer = CInt(GetDrawX() * _Size.X)
                TextClip.Width = w
                DrawClip.Width = w
            End If
        End Sub
        ''' <summary>
        ''' 文本内容
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal value As String)
                ' No text is handled as the base handles it.
                If value Is Nothing Then MyBase.Text = value : Return
                ' MyBase._Text is the same field as _Text, so this compares the new value with the
                ' current text.
                If MyBase._Text <> value Then
                    ' Setting the field directly bypasses the base setter, so Size is not measured
                    ' from this text and Content is built only once, at the current Size.
                    _Text = value
                    Content = New TextContainerBase(Game, value, Size, _TextStyle)

                    Dim w As Single = _Size.X
                    _Texts = value.ToCharArray
                    ' One entry per character; an empty string gives an empty array, which
                    ' UpdateClip's length check skips.
                    ReDim _TextsLeft(_Texts.Length - 1)
                    Dim prefix As String = ""
                    For i As Integer = 0 To value.Length - 1
                        ' Each entry is the width of the characters before index i divided by the
                        ' line width, which is where character i starts; the first entry is the
                        ' width of an empty prefix.
                        _TextsLeft(i) = (Content.Font.MeasureString(prefix).X / w)
                        prefix &= _Texts(i)
                    Next
                    ' As in the base setter, new text starts fully shown unless Progress is
                    ' already non-zero.
                    If Progress = 0 Then _Progress = 1
                End If
            End Set
        End Property
#End Region
    End Class
#End Region
End Namespace
