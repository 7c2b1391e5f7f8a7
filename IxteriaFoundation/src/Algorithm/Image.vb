' Makes XNA textures: resized copies of a texture or image stream, and generated white or
' vertical-gradient fills. Resizing goes through Texture2D.FromStream at the target size, via an
' in-memory PNG when the source is a texture, while the generators fill a width × height Color
' array row by row and upload it with SetData.
Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Resources
Imports System.Xml.Linq
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework
Imports Ixteria.Foundation.Algorithm


Namespace Algorithm
Public NotInheritable Class Image
    
    ''' <summary>
    ''' The PNG round trip lets FromStream do the resizing; the new texture is created on the
    ''' original's GraphicsDevice and the original is left as it was.
    ''' </summary>
    Public Shared Function Scale(originalImg As Microsoft.Xna.Framework.Graphics.Texture2D, width As Integer, height As Integer, Optional aspectRatio As Boolean = False) As Texture2D

        Dim resizedImg As Texture2D

        Using ms As New MemoryStream()
            originalImg.SaveAsPng(ms, originalImg.Width, originalImg.Height)
            ' Rewinds after writing, otherwise FromStream would start reading at the end of the
            ' PNG.
            ms.Seek(0, SeekOrigin.Begin)

            resizedImg = Texture2D.FromStream(originalImg.GraphicsDevice, ms, width, height, aspectRatio)

        End Using

        Return resizedImg

    End Function

    Public Shared Function Scale(sourceStream As System.IO.Stream, originalImg As String, newFileName As String, width As Integer, height As Integer, Optional aspectRatio As Boolean = False) As Boolean
        Try

            Dim scaled As Texture2D

            scaled = Texture2D.FromStream(Nothing, sourceStream, width, height, aspectRatio)

            ' Writes into the per-assembly user isolated store, replacing any file already named
            ' newFileName; any exception while decoding or writing makes the function return
            ' False.
            Using stream = IsolatedStorageFile.GetUserStoreForAssembly().OpenFile(newFileName, FileMode.Create)
                scaled.SaveAsPng(stream, width, height)
                ' Close 必須
                stream.Close()
            End Using

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function GetAlphaTexture(g As Microsoft.Xna.Framework.Graphics.GraphicsDevice, r As Vector2) As Texture2D

        Dim pixels() As Color = New Color(0) {}

        ' Sizes go through CInt, so a 10.5 × 4 vector gives a 10 × 4 texture, and SetData needs
        ' exactly that many colors.
        Array.Resize(pixels, CInt(r.X) * CInt(r.Y))

        For i As Integer = 0 To pixels.Length - 1
            pixels(i) = New Color(255, 255, 255, 255)
        Next

        Dim texture As New Texture2D(g, CInt(r.X), CInt(r.Y))
        texture.SetData(Of Color)(pixels)

        Return texture

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     縦方向のグラデーションのテクスチャを作る
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetGradientColorTexture(g As Microsoft.Xna.Framework.Graphics.GraphicsDevice, r As Vector2, startColor As Color, endColor As Color, Optional divisor As Integer = 1) As Texture2D

        Dim pixels() As Color = New Color(0) {}
        Array.Resize(pixels, CInt(r.X) * CInt(r.Y))

        Dim diffComp As Vector4 = endColor.ToVector4() - startColor.ToVector4()
        Dim pixel As Color
        pixel = New Color(startColor.ToVector4() + 0 * (diffComp / divisor))
        ' Row i's share of the way from startColor (top row) to endColor (bottom row).
        Dim steps As Integer = Global.System.Math.Max(CInt(r.Y) - 1, 1)

        For i As Integer = 0 To CInt(r.Y) - 1
            ' Colors change only on rows that are multiples of divisor, and the rows between
            ' repeat the last one: with 5 rows, steps = 4 and divisor = 2, rows 0, 2 and 4 take 0,
            ' 2/4 and 4/4 of the way, giving bands. A zero divisor makes Mod throw.
            If (i Mod divisor) = 0 Then
                'Pixel色計算
                pixel = New Color(startColor.ToVector4() + i * (diffComp / steps))
            End If

            For j As Integer = 0 To CInt(r.X) - 1
                Dim element As Integer = (i * CInt(r.X)) + j
                pixels(element) = pixel
            Next
        Next

        Dim texture As New Texture2D(g, CInt(r.X), CInt(r.Y))
        texture.SetData(Of Color)(pixels)

        Return texture

    End Function
End Class
End Namespace
