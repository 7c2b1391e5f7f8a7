Imports System.Runtime.CompilerServices
Namespace Microsoft.Xna.Framework.Graphics

    Public Module Extension

        ''' <summary>
        ''' Use to convert a image which is non-premultiply alpha to premutiply alpha, 
        ''' otherwise sprintbatch.draw will not work
        ''' </summary>
        <Extension>
        Public Sub PreMultiplyAlphas(texture As Texture2D)
            Dim pixels((texture.Width * texture.Height) - 1) As Graphics.PackedVector.Byte4
            Dim newColor As Integer

            'Retrieve a color array from the image
            'this is done instead of going through
            'the entire image, for less performance hit
            texture.GetData(Of PackedVector.Byte4)(pixels)

            For index As Integer = 0 To pixels.Length - 1
                Dim data As Microsoft.Xna.Framework.Vector4, alpha As Single
                ' Byte4.ToVector4 gives components from 0 to 255, not 0 to 1, so alpha is divided
                ' by 255.
                data = pixels(index).ToVector4()
                alpha = data.W / 255.0F
                Dim a, r, g, b As Integer

                a = data.W
                ' Example: alpha 128 and red 200 give 128 / 255 * 200, about 100.4, truncated to
                ' 100.
                r = Math.Truncate(alpha * data.X)
                g = Math.Truncate(alpha * data.Y)
                b = Math.Truncate(alpha * data.Z)

                ' Packs the bytes as A, B, G, R from high to low, so red ends up in the lowest
                ' byte. Each part is at most 255, so the sum cannot overflow.
                newColor = (a << 24) + (b << 16) + (g << 8) + (r)

                Dim bytes() As Byte = BitConverter.GetBytes(newColor)

                pixels(index).PackedValue = BitConverter.ToUInt32(bytes, 0)

            Next
            texture.SetData(Of Graphics.PackedVector.Byte4)(pixels)
        End Sub

        <Extension>
        Function GetSize(ByVal [Me] As Texture2D) As Vector2
            ' A Nothing texture reports a size of zero instead of throwing.
            If [Me] Is Nothing Then
                Return Vector2.Zero
            Else
                Return New Vector2([Me].Width, [Me].Height)
            End If
        End Function

    End Module

End Namespace
