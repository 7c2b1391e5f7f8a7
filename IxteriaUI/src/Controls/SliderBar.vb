' Makes a horizontal slider whose thumb is an Image created in each constructor and textured
' through SliderTexture. The control updates and draws the thumb itself, before its base. Dragging
' comes from the thumb's mouse events: button down records the press and point, each move shifts
' the thumb by the horizontal distance since the last point, and button up ends the drag. Each of
' these events is marked handled.
Imports Microsoft.Xna.Framework
Imports Ixteria.UI.Metadata

Namespace Controls
    Public Class SliderBar
        Inherits UIElementBase

        <XamlAware(IsPlainType:=False, ElementName:="SliderTexture", Initializer:=GetType(Texture2DObjectConverter))>
        Public Property SliderTexture As Ixteria.Resources.ResourceManager.Texture2DObject
            Get
                Return Slider.Foreground
            End Get
            Set(value As Ixteria.Resources.ResourceManager.Texture2DObject)
                Slider.Foreground = value
            End Set
        End Property

        Public Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            Me.Name = Me.GetType().Name + "_" + Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid().ToByteArray())
            Slider = New Image(Me)
        End Sub

        Public Sub New(Name As String, Parent As UIElementBase)
            MyBase.New(Name, Parent)
            Slider = New Image(Me)
        End Sub

        ''' <summary>
        ''' WithEvents lets the Handles clauses below hook the thumb once a constructor assigns it.
        ''' </summary>
        Private WithEvents Slider As Image

        ''' <summary>
        ''' The thumb is updated and drawn here, as a Panel updates and draws its children.
        ''' </summary>
        Public Overrides Sub Update(gameTime As GameTime)
            Slider.Update(gameTime)
            MyBase.Update(gameTime)
        End Sub

        Public Overrides Sub Draw(SpriteBatch As Microsoft.Xna.Framework.Graphics.SpriteBatch)
            If Visible Then Slider.Draw(SpriteBatch)
            MyBase.Draw(SpriteBatch)
        End Sub

        Private Sub Slider_MouseLeftButtonDown(sender As Object, e As Ixteria.UI.Input.MouseInputEventArgs) Handles Slider.MouseLeftButtonDown
            e.Handled = True
            m_mouseLeftButtonDown = True
            ' This point is where the first move measures its distance from.
            m_lastPoint = Microsoft.Xna.Framework.Extension.ToVector2(e.Location)
        End Sub

        Private Sub Slider_MouseLeftButtonUp(sender As Object, e As Ixteria.UI.Input.MouseInputEventArgs) Handles Slider.MouseLeftButtonUp
            e.Handled = True
            m_mouseLeftButtonDown = False
        End Sub

        ''' <summary>
        ''' Only a button-up on the thumb clears this flag.
        ''' </summary>
        Private m_mouseLeftButtonDown As Boolean = False
        Private m_lastPoint As Vector2 = Vector2.Zero
        Private Sub Slider_MouseMove(sender As Object, e As Ixteria.UI.Input.MouseInputEventArgs) Handles Slider.MouseMove
            e.Handled = True
            If m_mouseLeftButtonDown Then
                Dim SliderAbsoluteLocation As Vector2 = Slider.Location + Location
                Dim PositionOffsetWithinSlider As Vector2 = Location - SliderAbsoluteLocation
                Dim point As Vector2 = Microsoft.Xna.Framework.Extension.ToVector2(e.Location)
                ' A step is applied only if the new X stays in the range from 0 up to, but not
                ' including, Size.X - Slider.Size.X. For example, with width 200, a 20-wide thumb
                ' at 170 and a step of +15, the result 185 is not below 180, so the thumb stays
                ' put; a step that is too large is dropped whole, not clamped.
                If Slider.Location.X + (point - m_lastPoint).X >= 0 And Slider.Location.X + (point - m_lastPoint).X < Size.X - Slider.Size.X Then
                    Slider.Location = New Vector2(Slider.Location.X + (point - m_lastPoint).X, Slider.Location.Y)
                End If
                ' The point is updated even when a step is dropped, so that distance is not
                ' applied again on the next move.
                m_lastPoint = point
            End If
        End Sub
    End Class
End Namespace
