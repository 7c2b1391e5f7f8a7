' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework): Color, a packed 32-bit RGBA value
' (R in the lowest byte) with XNA's named colours as Shared properties, and PackedVector.Byte4.
Namespace Microsoft.Xna.Framework

    <Serializable>
    Public Structure Color
        Private packedValue As UInteger

        ''' <summary>Each channel is clamped to 0-255; alpha is opaque.</summary>
        Public Sub New(r As Integer, g As Integer, b As Integer)
            Me.New(r, g, b, 255)
        End Sub

        ''' <summary>Each channel is clamped to 0-255.</summary>
        Public Sub New(r As Integer, g As Integer, b As Integer, a As Integer)
            packedValue = ClampByte(r) Or (ClampByte(g) << 8) Or (ClampByte(b) << 16) Or (ClampByte(a) << 24)
        End Sub

        ''' <summary>X, Y, Z and W (0 to 1) become R, G, B and A.</summary>
        Public Sub New(vector As Vector4)
            Me.New(ToChannel(vector.X), ToChannel(vector.Y), ToChannel(vector.Z), ToChannel(vector.W))
        End Sub

        Private Shared Function ClampByte(value As Integer) As UInteger
            Return CUInt(Math.Min(255, Math.Max(0, value)))
        End Function

        Private Shared Function ToChannel(value As Single) As Integer
            Return CInt(Math.Round(Math.Min(1.0F, Math.Max(0.0F, value)) * 255.0F))
        End Function

        Public Property R As Byte
            Get
                Return CByte(packedValue And &HFFUI)
            End Get
            Set(value As Byte)
                packedValue = (packedValue And &HFFFFFF00UI) Or value
            End Set
        End Property

        Public Property G As Byte
            Get
                Return CByte((packedValue >> 8) And &HFFUI)
            End Get
            Set(value As Byte)
                packedValue = (packedValue And &HFFFF00FFUI) Or (CUInt(value) << 8)
            End Set
        End Property

        Public Property B As Byte
            Get
                Return CByte((packedValue >> 16) And &HFFUI)
            End Get
            Set(value As Byte)
                packedValue = (packedValue And &HFF00FFFFUI) Or (CUInt(value) << 16)
            End Set
        End Property

        Public Property A As Byte
            Get
                Return CByte(packedValue >> 24)
            End Get
            Set(value As Byte)
                packedValue = (packedValue And &HFFFFFFUI) Or (CUInt(value) << 24)
            End Set
        End Property

        Public Function ToVector4() As Vector4
            Return New Vector4(R / 255.0F, G / 255.0F, B / 255.0F, A / 255.0F)
        End Function

        ''' <summary>Premultiplies X, Y and Z by the alpha W.</summary>
        Public Shared Function FromNonPremultiplied(vector As Vector4) As Color
            Return New Color(New Vector4(vector.X * vector.W, vector.Y * vector.W, vector.Z * vector.W, vector.W))
        End Function

        ''' <summary>Scales all four channels, clamped to 0-255.</summary>
        Public Shared Operator *(value As Color, scale As Single) As Color
            ' VB's CInt rounds a half to even and throws OverflowException when a product passes
            ' Integer.MaxValue, that is, when a scale above about 8.4 million meets a channel of
            ' 255, or when the scale is NaN. XNA's Color multiplication clamps the scale and does
            ' not throw.
            Return New Color(CInt(value.R * scale), CInt(value.G * scale), CInt(value.B * scale), CInt(value.A * scale))
        End Operator

        Public Shared Operator =(a As Color, b As Color) As Boolean
            Return a.packedValue = b.packedValue
        End Operator

        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return a.packedValue <> b.packedValue
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Color AndAlso DirectCast(obj, Color).packedValue = packedValue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return packedValue.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.CurrentCulture, "{{R:{0} G:{1} B:{2} A:{3}}}", R, G, B, A)
        End Function

        ' The named colours (premultiplied, so Transparent is all zero).
        Public Shared ReadOnly Property Transparent As New Color(0, 0, 0, 0)
        Public Shared ReadOnly Property AliceBlue As New Color(240, 248, 255, 255)
        Public Shared ReadOnly Property AntiqueWhite As New Color(250, 235, 215, 255)
        Public Shared ReadOnly Property Aqua As New Color(0, 255, 255, 255)
        Public Shared ReadOnly Property Aquamarine As New Color(127, 255, 212, 255)
        Public Shared ReadOnly Property Azure As New Color(240, 255, 255, 255)
        Public Shared ReadOnly Property Beige As New Color(245, 245, 220, 255)
        Public Shared ReadOnly Property Bisque As New Color(255, 228, 196, 255)
        Public Shared ReadOnly Property Black As New Color(0, 0, 0, 255)
        Public Shared ReadOnly Property BlanchedAlmond As New Color(255, 235, 205, 255)
        Public Shared ReadOnly Property Blue As New Color(0, 0, 255, 255)
        Public Shared ReadOnly Property BlueViolet As New Color(138, 43, 226, 255)
        Public Shared ReadOnly Property Brown As New Color(165, 42, 42, 255)
        Public Shared ReadOnly Property BurlyWood As New Color(222, 184, 135, 255)
        Public Shared ReadOnly Property CadetBlue As New Color(95, 158, 160, 255)
        Public Shared ReadOnly Property Chartreuse As New Color(127, 255, 0, 255)
        Public Shared ReadOnly Property Chocolate As New Color(210, 105, 30, 255)
        Public Shared ReadOnly Property Coral As New Color(255, 127, 80, 255)
        Public Shared ReadOnly Property CornflowerBlue As New Color(100, 149, 237, 255)
        Public Shared ReadOnly Property Cornsilk As New Color(255, 248, 220, 255)
        Public Shared ReadOnly Property Crimson As New Color(220, 20, 60, 255)
        Public Shared ReadOnly Property Cyan As New Color(0, 255, 255, 255)
        Public Shared ReadOnly Property DarkBlue As New Color(0, 0, 139, 255)
        Public Shared ReadOnly Property DarkCyan As New Color(0, 139, 139, 255)
        Public Shared ReadOnly Property DarkGoldenrod As New Color(184, 134, 11, 255)
        Public Shared ReadOnly Property DarkGray As New Color(169, 169, 169, 255)
        Public Shared ReadOnly Property DarkGreen As New Color(0, 100, 0, 255)
        Public Shared ReadOnly Property DarkKhaki As New Color(189, 183, 107, 255)
        Public Shared ReadOnly Property DarkMagenta As New Color(139, 0, 139, 255)
        Public Shared ReadOnly Property DarkOliveGreen As New Color(85, 107, 47, 255)
        Public Shared ReadOnly Property DarkOrange As New Color(255, 140, 0, 255)
        Public Shared ReadOnly Property DarkOrchid As New Color(153, 50, 204, 255)
        Public Shared ReadOnly Property DarkRed As New Color(139, 0, 0, 255)
        Public Shared ReadOnly Property DarkSalmon As New Color(233, 150, 122, 255)
        Public Shared ReadOnly Property DarkSeaGreen As New Color(143, 188, 139, 255)
        Public Shared ReadOnly Property DarkSlateBlue As New Color(72, 61, 139, 255)
        Public Shared ReadOnly Property DarkSlateGray As New Color(47, 79, 79, 255)
        Public Shared ReadOnly Property DarkTurquoise As New Color(0, 206, 209, 255)
        Public Shared ReadOnly Property DarkViolet As New Color(148, 0, 211, 255)
        Public Shared ReadOnly Property DeepPink As New Color(255, 20, 147, 255)
        Public Shared ReadOnly Property DeepSkyBlue As New Color(0, 191, 255, 255)
        Public Shared ReadOnly Property DimGray As New Color(105, 105, 105, 255)
        Public Shared ReadOnly Property DodgerBlue As New Color(30, 144, 255, 255)
        Public Shared ReadOnly Property Firebrick As New Color(178, 34, 34, 255)
        Public Shared ReadOnly Property FloralWhite As New Color(255, 250, 240, 255)
        Public Shared ReadOnly Property ForestGreen As New Color(34, 139, 34, 255)
        Public Shared ReadOnly Property Fuchsia As New Color(255, 0, 255, 255)
        Public Shared ReadOnly Property Gainsboro As New Color(220, 220, 220, 255)
        Public Shared ReadOnly Property GhostWhite As New Color(248, 248, 255, 255)
        Public Shared ReadOnly Property Gold As New Color(255, 215, 0, 255)
        Public Shared ReadOnly Property Goldenrod As New Color(218, 165, 32, 255)
        Public Shared ReadOnly Property Gray As New Color(128, 128, 128, 255)
        Public Shared ReadOnly Property Green As New Color(0, 128, 0, 255)
        Public Shared ReadOnly Property GreenYellow As New Color(173, 255, 47, 255)
        Public Shared ReadOnly Property Honeydew As New Color(240, 255, 240, 255)
        Public Shared ReadOnly Property HotPink As New Color(255, 105, 180, 255)
        Public Shared ReadOnly Property IndianRed As New Color(205, 92, 92, 255)
        Public Shared ReadOnly Property Indigo As New Color(75, 0, 130, 255)
        Public Shared ReadOnly Property Ivory As New Color(255, 255, 240, 255)
        Public Shared ReadOnly Property Khaki As New Color(240, 230, 140, 255)
        Public Shared ReadOnly Property Lavender As New Color(230, 230, 250, 255)
        Public Shared ReadOnly Property LavenderBlush As New Color(255, 240, 245, 255)
        Public Shared ReadOnly Property LawnGreen As New Color(124, 252, 0, 255)
        Public Shared ReadOnly Property LemonChiffon As New Color(255, 250, 205, 255)
        Public Shared ReadOnly Property LightBlue As New Color(173, 216, 230, 255)
        Public Shared ReadOnly Property LightCoral As New Color(240, 128, 128, 255)
        Public Shared ReadOnly Property LightCyan As New Color(224, 255, 255, 255)
        Public Shared ReadOnly Property LightGoldenrodYellow As New Color(250, 250, 210, 255)
        Public Shared ReadOnly Property LightGray As New Color(211, 211, 211, 255)
        Public Shared ReadOnly Property LightGreen As New Color(144, 238, 144, 255)
        Public Shared ReadOnly Property LightPink As New Color(255, 182, 193, 255)
        Public Shared ReadOnly Property LightSalmon As New Color(255, 160, 122, 255)
        Public Shared ReadOnly Property LightSeaGreen As New Color(32, 178, 170, 255)
        Public Shared ReadOnly Property LightSkyBlue As New Color(135, 206, 250, 255)
        Public Shared ReadOnly Property LightSlateGray As New Color(119, 136, 153, 255)
        Public Shared ReadOnly Property LightSteelBlue As New Color(176, 196, 222, 255)
        Public Shared ReadOnly Property LightYellow As New Color(255, 255, 224, 255)
        Public Shared ReadOnly Property Lime As New Color(0, 255, 0, 255)
        Public Shared ReadOnly Property LimeGreen As New Color(50, 205, 50, 255)
        Public Shared ReadOnly Property Linen As New Color(250, 240, 230, 255)
        Public Shared ReadOnly Property Magenta As New Color(255, 0, 255, 255)
        Public Shared ReadOnly Property Maroon As New Color(128, 0, 0, 255)
        Public Shared ReadOnly Property MediumAquamarine As New Color(102, 205, 170, 255)
        Public Shared ReadOnly Property MediumBlue As New Color(0, 0, 205, 255)
        Public Shared ReadOnly Property MediumOrchid As New Color(186, 85, 211, 255)
        Public Shared ReadOnly Property MediumPurple As New Color(147, 112, 219, 255)
        Public Shared ReadOnly Property MediumSeaGreen As New Color(60, 179, 113, 255)
        Public Shared ReadOnly Property MediumSlateBlue As New Color(123, 104, 238, 255)
        Public Shared ReadOnly Property MediumSpringGreen As New Color(0, 250, 154, 255)
        Public Shared ReadOnly Property MediumTurquoise As New Color(72, 209, 204, 255)
        Public Shared ReadOnly Property MediumVioletRed As New Color(199, 21, 133, 255)
        Public Shared ReadOnly Property MidnightBlue As New Color(25, 25, 112, 255)
        Public Shared ReadOnly Property MintCream As New Color(245, 255, 250, 255)
        Public Shared ReadOnly Property MistyRose As New Color(255, 228, 225, 255)
        Public Shared ReadOnly Property Moccasin As New Color(255, 228, 181, 255)
        Public Shared ReadOnly Property NavajoWhite As New Color(255, 222, 173, 255)
        Public Shared ReadOnly Property Navy As New Color(0, 0, 128, 255)
        Public Shared ReadOnly Property OldLace As New Color(253, 245, 230, 255)
        Public Shared ReadOnly Property Olive As New Color(128, 128, 0, 255)
        Public Shared ReadOnly Property OliveDrab As New Color(107, 142, 35, 255)
        Public Shared ReadOnly Property Orange As New Color(255, 165, 0, 255)
        Public Shared ReadOnly Property OrangeRed As New Color(255, 69, 0, 255)
        Public Shared ReadOnly Property Orchid As New Color(218, 112, 214, 255)
        Public Shared ReadOnly Property PaleGoldenrod As New Color(238, 232, 170, 255)
        Public Shared ReadOnly Property PaleGreen As New Color(152, 251, 152, 255)
        Public Shared ReadOnly Property PaleTurquoise As New Color(175, 238, 238, 255)
        Public Shared ReadOnly Property PaleVioletRed As New Color(219, 112, 147, 255)
        Public Shared ReadOnly Property PapayaWhip As New Color(255, 239, 213, 255)
        Public Shared ReadOnly Property PeachPuff As New Color(255, 218, 185, 255)
        Public Shared ReadOnly Property Peru As New Color(205, 133, 63, 255)
        Public Shared ReadOnly Property Pink As New Color(255, 192, 203, 255)
        Public Shared ReadOnly Property Plum As New Color(221, 160, 221, 255)
        Public Shared ReadOnly Property PowderBlue As New Color(176, 224, 230, 255)
        Public Shared ReadOnly Property Purple As New Color(128, 0, 128, 255)
        Public Shared ReadOnly Property Red As New Color(255, 0, 0, 255)
        Public Shared ReadOnly Property RosyBrown As New Color(188, 143, 143, 255)
        Public Shared ReadOnly Property RoyalBlue As New Color(65, 105, 225, 255)
        Public Shared ReadOnly Property SaddleBrown As New Color(139, 69, 19, 255)
        Public Shared ReadOnly Property Salmon As New Color(250, 128, 114, 255)
        Public Shared ReadOnly Property SandyBrown As New Color(244, 164, 96, 255)
        Public Shared ReadOnly Property SeaGreen As New Color(46, 139, 87, 255)
        Public Shared ReadOnly Property SeaShell As New Color(255, 245, 238, 255)
        Public Shared ReadOnly Property Sienna As New Color(160, 82, 45, 255)
        Public Shared ReadOnly Property Silver As New Color(192, 192, 192, 255)
        Public Shared ReadOnly Property SkyBlue As New Color(135, 206, 235, 255)
        Public Shared ReadOnly Property SlateBlue As New Color(106, 90, 205, 255)
        Public Shared ReadOnly Property SlateGray As New Color(112, 128, 144, 255)
        Public Shared ReadOnly Property Snow As New Color(255, 250, 250, 255)
        Public Shared ReadOnly Property SpringGreen As New Color(0, 255, 127, 255)
        Public Shared ReadOnly Property SteelBlue As New Color(70, 130, 180, 255)
        Public Shared ReadOnly Property Tan As New Color(210, 180, 140, 255)
        Public Shared ReadOnly Property Teal As New Color(0, 128, 128, 255)
        Public Shared ReadOnly Property Thistle As New Color(216, 191, 216, 255)
        Public Shared ReadOnly Property Tomato As New Color(255, 99, 71, 255)
        Public Shared ReadOnly Property Turquoise As New Color(64, 224, 208, 255)
        Public Shared ReadOnly Property Violet As New Color(238, 130, 238, 255)
        Public Shared ReadOnly Property Wheat As New Color(245, 222, 179, 255)
        Public Shared ReadOnly Property White As New Color(255, 255, 255, 255)
        Public Shared ReadOnly Property WhiteSmoke As New Color(245, 245, 245, 255)
        Public Shared ReadOnly Property Yellow As New Color(255, 255, 0, 255)
        Public Shared ReadOnly Property YellowGreen As New Color(154, 205, 50, 255)
    End Structure

End Namespace

Namespace Microsoft.Xna.Framework.Graphics.PackedVector

    ''' <summary>Four unsigned bytes packed into 32 bits, X in the lowest byte.</summary>
    <Serializable>
    Public Structure Byte4
        Private packed As UInteger

        Public Property PackedValue As UInteger
            Get
                Return packed
            End Get
            Set(value As UInteger)
                packed = value
            End Set
        End Property

        ''' <summary>The four bytes as 0-255 floats: X = bits 0-7, Y = 8-15, Z = 16-23, W = 24-31.</summary>
        Public Function ToVector4() As Vector4
            Return New Vector4(packed And &HFFUI, (packed >> 8) And &HFFUI, (packed >> 16) And &HFFUI, packed >> 24)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Byte4 AndAlso DirectCast(obj, Byte4).packed = packed
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return packed.GetHashCode()
        End Function
    End Structure

End Namespace
