Imports System.Runtime.CompilerServices
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework

    Public Module Extension
        <Extension>
        Public Function ToPoint(source As Vector2) As Point
            ' Half a pixel up, then down to the whole pixel: 1.5 gives 2 and 1.4 gives 1.
            Return New Point(CInt(Math.Floor(source.X + 0.5)), CInt(Math.Floor(source.Y + 0.5)))
        End Function

        <Extension>
        Public Function ToVector2(source As Point) As Vector2
            Return New Vector2(source.X, source.Y)
        End Function

        ''' <summary>
        ''' Create a texture2D object filled with a single color
        ''' </summary>
        <Extension>
        Public Function GetPureColorTexture(c As Color, width As Integer, height As Integer, g As GraphicsDevice) As Texture2D



            Dim ret As New Texture2D(g, width, height)
            ' The array starts with one element and is resized to one slot per pixel. GetData then
            ' fills it before every slot is overwritten.
            Dim ca(0) As Color
            Array.Resize(ca, (ret.Width * ret.Height))
            ret.GetData(ca)
            For i = 0 To ca.Length - 1
                ca(i) = c
            Next
            ret.SetData(ca)

            Return ret
        End Function


        <Extension>
        Public Function GenerateRetangleTexture(rect As Rectangle, g As GraphicsDevice, Optional width As Integer = 1, Optional c As Nullable(Of Color) = Nothing) As Texture2D
            ' A missing color defaults to black. The texture takes only the size of rect, not its
            ' position.
            If c Is Nothing Then c = Color.Black
            Dim ret As New Texture2D(g, rect.Width, rect.Height)
            Dim ca(0) As Color
            Array.Resize(ca, (ret.Width * ret.Height))
            ret.GetData(ca)

            For i = 0 To rect.Width - 1
                For j = 0 To rect.Height - 1
                    ' Pixels are stored row by row: column i of row j is at j * Width + i.
                    If i = 0 Or j = 0 Then
                        ca(j * rect.Width + i) = c
                    Else
                        ca(j * rect.Width + i) = Color.Transparent
                    End If
                Next
            Next
            ret.SetData(ca)
            Return ret
        End Function

        ''' <summary>
        ''' Unlike the other members of this module, this is not an extension and is called with
        ''' both rectangles as arguments.
        ''' </summary>
        Public Function GetIntersectionDepth(rectA As Rectangle, rectB As Rectangle) As Vector2
            ' Calculate half sizes.
            Dim halfWidthA As Single = rectA.Width / 2.0F
            Dim halfHeightA As Single = rectA.Height / 2.0F
            Dim halfWidthB As Single = rectB.Width / 2.0F
            Dim halfHeightB As Single = rectB.Height / 2.0F

            ' Calculate centers.
            Dim centerA As New Vector2(rectA.Left + halfWidthA, rectA.Top + halfHeightA)
            Dim centerB As New Vector2(rectB.Left + halfWidthB, rectB.Top + halfHeightB)

            ' Calculate current and minimum-non-intersecting distances between centers.
            Dim distanceX As Single = centerA.X - centerB.X
            Dim distanceY As Single = centerA.Y - centerB.Y
            Dim minDistanceX As Single = halfWidthA + halfWidthB
            Dim minDistanceY As Single = halfHeightA + halfHeightB

            ' If we are not intersecting at all, return (0, 0).
            If Math.Abs(distanceX) >= minDistanceX OrElse Math.Abs(distanceY) >= minDistanceY Then Return Vector2.Zero

            ' Calculate and return intersection depths.
            Dim depthX As Single = If(distanceX > 0, minDistanceX - distanceX, -minDistanceX - distanceX)
            Dim depthY As Single = If(distanceY > 0, minDistanceY - distanceY, -minDistanceY - distanceY)
            Return New Vector2(depthX, depthY)
        End Function

        ''' <summary>
        ''' Sets the preferred back-buffer size to desired and applies it. actual receives the size
        ''' applied; the result tells whether it is the desired one.
        ''' </summary>
        <Extension>
        Public Function TryChangeResolution(g As GraphicsDeviceManager, desired As Vector2, ByRef actual As Vector2) As Boolean
            g.PreferredBackBufferWidth = CInt(desired.X)
            g.PreferredBackBufferHeight = CInt(desired.Y)
            g.ApplyChanges()
            actual = New Vector2(g.PreferredBackBufferWidth, g.PreferredBackBufferHeight)
            Return actual.Equals(desired)
        End Function

    End Module

End Namespace
