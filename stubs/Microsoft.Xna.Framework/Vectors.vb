' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework): the vector, point and rectangle value
' types the project names, with their arithmetic computed for real.
Namespace Microsoft.Xna.Framework

    ''' <summary>
    ''' In this stub Vector2 has no operator for a Single on the left of *, unlike XNA's Vector2, so
    ''' scaleFactor * vector does not compile against it; only vector * scaleFactor does.
    ''' </summary>
    <Serializable>
    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared ReadOnly Property Zero As Vector2
            Get
                Return New Vector2(0, 0)
            End Get
        End Property

        Public Shared Operator +(value1 As Vector2, value2 As Vector2) As Vector2
            Return New Vector2(value1.X + value2.X, value1.Y + value2.Y)
        End Operator

        Public Shared Operator -(value1 As Vector2, value2 As Vector2) As Vector2
            Return New Vector2(value1.X - value2.X, value1.Y - value2.Y)
        End Operator

        Public Shared Operator *(value As Vector2, scaleFactor As Single) As Vector2
            Return New Vector2(value.X * scaleFactor, value.Y * scaleFactor)
        End Operator

        Public Shared Operator /(value As Vector2, divider As Single) As Vector2
            Return New Vector2(value.X / divider, value.Y / divider)
        End Operator

        Public Shared Operator =(value1 As Vector2, value2 As Vector2) As Boolean
            Return value1.X = value2.X AndAlso value1.Y = value2.Y
        End Operator

        Public Shared Operator <>(value1 As Vector2, value2 As Vector2) As Boolean
            Return Not value1 = value2
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector2 AndAlso Me = DirectCast(obj, Vector2)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor (Y.GetHashCode() << 1)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.CurrentCulture, "{{X:{0} Y:{1}}}", X, Y)
        End Function
    End Structure

    <Serializable>
    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator +(value1 As Vector3, value2 As Vector3) As Vector3
            Return New Vector3(value1.X + value2.X, value1.Y + value2.Y, value1.Z + value2.Z)
        End Operator

        Public Shared Operator -(value1 As Vector3, value2 As Vector3) As Vector3
            Return New Vector3(value1.X - value2.X, value1.Y - value2.Y, value1.Z - value2.Z)
        End Operator

        Public Shared Operator *(value As Vector3, scaleFactor As Single) As Vector3
            Return New Vector3(value.X * scaleFactor, value.Y * scaleFactor, value.Z * scaleFactor)
        End Operator

        Public Shared Operator /(value As Vector3, divider As Single) As Vector3
            Return New Vector3(value.X / divider, value.Y / divider, value.Z / divider)
        End Operator

        ''' <summary>
        ''' In this stub Vector3 has no = or &lt;&gt; operator, unlike XNA's Vector3, which defines
        ''' both; here two Vector3 values compare only through Equals.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Vector3 Then Return False
            Dim other = DirectCast(obj, Vector3)
            Return X = other.X AndAlso Y = other.Y AndAlso Z = other.Z
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor (Y.GetHashCode() << 1) Xor (Z.GetHashCode() << 2)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.CurrentCulture, "{{X:{0} Y:{1} Z:{2}}}", X, Y, Z)
        End Function
    End Structure

    <Serializable>
    Public Structure Vector4
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single

        Public Sub New(x As Single, y As Single, z As Single, w As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.W = w
        End Sub

        Public Shared Operator +(value1 As Vector4, value2 As Vector4) As Vector4
            Return New Vector4(value1.X + value2.X, value1.Y + value2.Y, value1.Z + value2.Z, value1.W + value2.W)
        End Operator

        Public Shared Operator -(value1 As Vector4, value2 As Vector4) As Vector4
            Return New Vector4(value1.X - value2.X, value1.Y - value2.Y, value1.Z - value2.Z, value1.W - value2.W)
        End Operator

        Public Shared Operator *(value1 As Vector4, scaleFactor As Single) As Vector4
            Return New Vector4(value1.X * scaleFactor, value1.Y * scaleFactor, value1.Z * scaleFactor, value1.W * scaleFactor)
        End Operator

        Public Shared Operator *(scaleFactor As Single, value1 As Vector4) As Vector4
            Return value1 * scaleFactor
        End Operator

        Public Shared Operator /(value1 As Vector4, divider As Single) As Vector4
            Return New Vector4(value1.X / divider, value1.Y / divider, value1.Z / divider, value1.W / divider)
        End Operator

        Public Shared Operator =(value1 As Vector4, value2 As Vector4) As Boolean
            Return value1.X = value2.X AndAlso value1.Y = value2.Y AndAlso value1.Z = value2.Z AndAlso value1.W = value2.W
        End Operator

        Public Shared Operator <>(value1 As Vector4, value2 As Vector4) As Boolean
            Return Not value1 = value2
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector4 AndAlso Me = DirectCast(obj, Vector4)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor (Y.GetHashCode() << 1) Xor (Z.GetHashCode() << 2) Xor (W.GetHashCode() << 3)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.CurrentCulture, "{{X:{0} Y:{1} Z:{2} W:{3}}}", X, Y, Z, W)
        End Function
    End Structure

    <Serializable>
    Public Structure Point
        Public X As Integer
        Public Y As Integer

        Public Sub New(x As Integer, y As Integer)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared Operator =(a As Point, b As Point) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator

        Public Shared Operator <>(a As Point, b As Point) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point AndAlso Me = DirectCast(obj, Point)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X Xor (Y << 16)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.CurrentCulture, "{{X:{0} Y:{1}}}", X, Y)
        End Function
    End Structure

    <Serializable>
    Public Structure Rectangle
        Public X As Integer
        Public Y As Integer
        Public Width As Integer
        Public Height As Integer

        Public Sub New(x As Integer, y As Integer, width As Integer, height As Integer)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub

        Public Shared ReadOnly Property Empty As Rectangle
            Get
                Return New Rectangle()
            End Get
        End Property

        Public ReadOnly Property Left As Integer
            Get
                Return X
            End Get
        End Property

        Public ReadOnly Property Top As Integer
            Get
                Return Y
            End Get
        End Property

        Public Property Location As Point
            Get
                Return New Point(X, Y)
            End Get
            Set(value As Point)
                X = value.X
                Y = value.Y
            End Set
        End Property

        ''' <summary>True when the point lies inside; the right and bottom edges are outside.</summary>
        Public Function Contains(value As Point) As Boolean
            Return X <= value.X AndAlso value.X < X + Width AndAlso Y <= value.Y AndAlso value.Y < Y + Height
        End Function

        ''' <summary>True when the whole of value lies inside this rectangle.</summary>
        Public Function Contains(value As Rectangle) As Boolean
            Return X <= value.X AndAlso value.X + value.Width <= X + Width AndAlso
                   Y <= value.Y AndAlso value.Y + value.Height <= Y + Height
        End Function

        ''' <summary>True when the two overlap; rectangles that only touch do not intersect.</summary>
        Public Function Intersects(value As Rectangle) As Boolean
            Return value.X < X + Width AndAlso X < value.X + value.Width AndAlso
                   value.Y < Y + Height AndAlso Y < value.Y + value.Height
        End Function

        Public Shared Operator =(a As Rectangle, b As Rectangle) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Width = b.Width AndAlso a.Height = b.Height
        End Operator

        Public Shared Operator <>(a As Rectangle, b As Rectangle) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Rectangle AndAlso Me = DirectCast(obj, Rectangle)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X Xor (Y << 8) Xor (Width << 16) Xor (Height << 24)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.CurrentCulture, "{{X:{0} Y:{1} Width:{2} Height:{3}}}", X, Y, Width, Height)
        End Function
    End Structure

End Namespace
