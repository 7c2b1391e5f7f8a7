' A style for buttons drawn from three slices of a skin texture. Until Load overrides them, the
' default source rectangles sit side by side at y 40, height 22. Left covers x 0 to 10, middle 10
' to 40 and right 40 to 50. Load first lets the base fill the property bag, then copies the named
' entries into the typed properties.
Imports Microsoft.Xna.Framework
Imports Ixteria.Resources.ResourceManager
Imports Microsoft.Xna
Imports System.Xml.Serialization, System.Xml
Namespace Styles
Public Class ButtonStyle
    Inherits Style

#Region "Properties"

    Public Property Skin As Texture2DObject
    Public Property SkinButtonLeft As Rectangle = New Rectangle(0, 40, 10, 22)
    Public Property SkinButtonRight As Rectangle = New Rectangle(40, 40, 10, 22)
    Public Property SkinButtonMiddle As Rectangle = New Rectangle(10, 40, 30, 22)

#End Region
    ''' <summary>
    ''' Four tint colours that stay at these values, since Load does not read them.
    ''' </summary>
    Public Property ButtonTintColors As Color() = New Color() {New Color(255, 255, 255), New Color(240, 240, 250), New Color(255, 255, 255), New Color(220, 220, 250)}

    Sub New(reader As XmlReader)
        MyBase.New(reader)
    End Sub
    Sub New(g As Microsoft.Xna.Framework.Game)
        Me.New("", g)
    End Sub
    'Fill with default values
    Sub New(StyleName As String, g As Microsoft.Xna.Framework.Game)
        MyBase.New(StyleName, g)
    End Sub

    Protected Overrides Sub Load(xml As XmlReader)
        MyBase.Load(xml)
        ' The bag key "NormalSkin" feeds Skin. A missing or differently typed entry leaves Skin
        ' Nothing.
        Skin = TryCast(Me("NormalSkin"), Texture2DObject) '因为基层已经做了类型检查，如果正确读取的话应该不会有CASTERR。
        ' A missing key returns Nothing, and CType turns it into an all-zero Rectangle, which
        ' replaces the default slice.
        SkinButtonLeft = CType(Me("SkinButtonLeft"), Rectangle)
        SkinButtonRight = CType(Me("SkinButtonRight"), Rectangle)
        SkinButtonMiddle = CType(Me("SkinButtonMiddle"), Rectangle)
    End Sub
End Class
End Namespace
