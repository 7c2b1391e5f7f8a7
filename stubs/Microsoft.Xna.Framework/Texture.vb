' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework.Graphics): textures that hold real
' pixels (32-bit RGBA, R in the lowest byte, like Color), decoded and encoded through System.Drawing.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Xna.Framework.Graphics

    Public MustInherit Class Texture
        Inherits GraphicsResource
    End Class

    Public Class Texture2D
        Inherits Texture

        Private ReadOnly m_width As Integer
        Private ReadOnly m_height As Integer
        ' One packed RGBA value per pixel, row by row.
        Private ReadOnly m_pixels As Integer()

        ''' <summary>A transparent black texture of the given size.</summary>
        Public Sub New(graphicsDevice As GraphicsDevice, width As Integer, height As Integer)
            If width <= 0 Then Throw New ArgumentOutOfRangeException("width")
            If height <= 0 Then Throw New ArgumentOutOfRangeException("height")
            ' A Nothing device is accepted here, whereas XNA throws ArgumentNullException when a
            ' resource is created without a device.
            Me.GraphicsDevice = graphicsDevice
            m_width = width
            m_height = height
            m_pixels = New Integer(width * height - 1) {}
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return m_width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return m_height
            End Get
        End Property

        ''' <summary>Copies the pixels into data, which must hold exactly the texture's bytes (e.g. one Color a pixel).</summary>
        Public Sub GetData(Of T As Structure)(data As T())
            CopyPixels(data, toTexture:=False)
        End Sub

        ''' <summary>Replaces the pixels with data, which must hold exactly the texture's bytes.</summary>
        Public Sub SetData(Of T As Structure)(data As T())
            CopyPixels(data, toTexture:=True)
        End Sub

        Private Sub CopyPixels(Of T As Structure)(data As T(), toTexture As Boolean)
            If data Is Nothing Then Throw New ArgumentNullException("data")
            If data.Length * Marshal.SizeOf(GetType(T)) <> m_pixels.Length * 4 Then
                Throw New ArgumentException("The size of the data passed in is too large or too small for this resource.")
            End If
            Dim handle = GCHandle.Alloc(data, GCHandleType.Pinned)
            Try
                If toTexture Then
                    Marshal.Copy(handle.AddrOfPinnedObject(), m_pixels, 0, m_pixels.Length)
                Else
                    Marshal.Copy(m_pixels, 0, handle.AddrOfPinnedObject(), m_pixels.Length)
                End If
            Finally
                handle.Free()
            End Try
        End Sub

        Friend Sub Fill(color As Color)
            Dim packed(0) As Integer
            Dim handle = GCHandle.Alloc(New Color() {color}, GCHandleType.Pinned)
            Try
                Marshal.Copy(handle.AddrOfPinnedObject(), packed, 0, 1)
            Finally
                handle.Free()
            End Try
            For i = 0 To m_pixels.Length - 1
                m_pixels(i) = packed(0)
            Next
        End Sub

        ''' <summary>Writes the texture as a PNG image, scaled to width by height.</summary>
        Public Sub SaveAsPng(stream As Stream, width As Integer, height As Integer)
            If stream Is Nothing Then Throw New ArgumentNullException("stream")
            Using bitmap = ToBitmap()
                If width = m_width AndAlso height = m_height Then
                    bitmap.Save(stream, ImageFormat.Png)
                Else
                    Using scaled = Resize(bitmap, width, height, keepAspectRatio:=False)
                        scaled.Save(stream, ImageFormat.Png)
                    End Using
                End If
            End Using
        End Sub

        ''' <summary>Decodes a PNG, JPEG, BMP or GIF image.</summary>
        Public Shared Function FromStream(graphicsDevice As GraphicsDevice, stream As Stream) As Texture2D
            Using bitmap = Decode(stream)
                Return FromBitmap(graphicsDevice, bitmap)
            End Using
        End Function

        ''' <summary>
        ''' Decodes an image into a width by height texture. With zoom the image keeps its aspect
        ''' ratio, scaled to cover the whole texture and centred (what overflows is cut off);
        ''' without, it is stretched to the texture.
        ''' </summary>
        Public Shared Function FromStream(graphicsDevice As GraphicsDevice, stream As Stream, width As Integer, height As Integer, zoom As Boolean) As Texture2D
            Using bitmap = Decode(stream), scaled = Resize(bitmap, width, height, zoom)
                Return FromBitmap(graphicsDevice, scaled)
            End Using
        End Function

        Private Shared Function Decode(stream As Stream) As Drawing.Bitmap
            If stream Is Nothing Then Throw New ArgumentNullException("stream")
            ' System.Drawing reads the stream lazily, so the bytes are copied first.
            Dim buffer As New MemoryStream()
            stream.CopyTo(buffer)
            buffer.Position = 0
            Try
                Using image = New Drawing.Bitmap(buffer)
                    Return New Drawing.Bitmap(image)
                End Using
            Catch ex As ArgumentException
                Throw New InvalidOperationException("The stream does not hold an image in a supported format.", ex)
            End Try
        End Function

        Private Shared Function Resize(bitmap As Drawing.Bitmap, width As Integer, height As Integer, keepAspectRatio As Boolean) As Drawing.Bitmap
            If width <= 0 Then Throw New ArgumentOutOfRangeException("width")
            If height <= 0 Then Throw New ArgumentOutOfRangeException("height")
            Dim result As New Drawing.Bitmap(width, height, PixelFormat.Format32bppArgb)
            Using g = Drawing.Graphics.FromImage(result)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.PixelOffsetMode = PixelOffsetMode.HighQuality
                g.CompositingMode = CompositingMode.SourceCopy
                If keepAspectRatio Then
                    Dim scale = Math.Max(width / bitmap.Width, height / bitmap.Height)
                    Dim w = CSng(bitmap.Width * scale), h = CSng(bitmap.Height * scale)
                    g.DrawImage(bitmap, (width - w) / 2, (height - h) / 2, w, h)
                Else
                    g.DrawImage(bitmap, 0, 0, width, height)
                End If
            End Using
            Return result
        End Function

        Private Shared Function FromBitmap(graphicsDevice As GraphicsDevice, bitmap As Drawing.Bitmap) As Texture2D
            Dim texture As New Texture2D(graphicsDevice, bitmap.Width, bitmap.Height)
            Dim bits = bitmap.LockBits(New Drawing.Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                For y = 0 To bitmap.Height - 1
                    Marshal.Copy(bits.Scan0 + y * bits.Stride, texture.m_pixels, y * bitmap.Width, bitmap.Width)
                Next
            Finally
                bitmap.UnlockBits(bits)
            End Try
            SwapRedBlue(texture.m_pixels)
            Return texture
        End Function

        Private Function ToBitmap() As Drawing.Bitmap
            Dim pixels = DirectCast(m_pixels.Clone(), Integer())
            SwapRedBlue(pixels)
            Dim bitmap As New Drawing.Bitmap(m_width, m_height, PixelFormat.Format32bppArgb)
            Dim bits = bitmap.LockBits(New Drawing.Rectangle(0, 0, m_width, m_height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Try
                For y = 0 To m_height - 1
                    Marshal.Copy(pixels, y * m_width, bits.Scan0 + y * bits.Stride, m_width)
                Next
            Finally
                bitmap.UnlockBits(bits)
            End Try
            Return bitmap
        End Function

        ' System.Drawing's 32bpp ARGB has blue in the lowest byte, Color has red there.
        Private Shared Sub SwapRedBlue(pixels As Integer())
            For i = 0 To pixels.Length - 1
                Dim p = pixels(i)
                pixels(i) = (p And &HFF00FF00) Or ((p >> 16) And &HFF) Or ((p And &HFF) << 16)
            Next
        End Sub
    End Class

    Public Class RenderTarget2D
        Inherits Texture2D

        Public Sub New(graphicsDevice As GraphicsDevice, width As Integer, height As Integer)
            MyBase.New(graphicsDevice, width, height)
        End Sub

        Public Sub New(graphicsDevice As GraphicsDevice, width As Integer, height As Integer, mipMap As Boolean, preferredFormat As SurfaceFormat, preferredDepthFormat As DepthFormat)
            ' mipMap, preferredFormat and preferredDepthFormat are ignored, whereas XNA uses them
            ' to choose the target's mipmaps, surface format and depth buffer.
            MyBase.New(graphicsDevice, width, height)
        End Sub
    End Class

End Namespace
