' Builds a Rectangle from location and size vectors, each component converted to Integer.
Imports Microsoft.Xna.Framework

Namespace Animation
Public NotInheritable Class AnimationHelper
    Public Shared Function CreatRect(ByVal Location As Vector2, ByVal Size As Vector2) As Rectangle
        Return New Rectangle(Location.X, Location.Y, Size.X, Size.Y)
    End Function

End Class
End Namespace
