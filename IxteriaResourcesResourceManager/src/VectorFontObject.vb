' Wraps a vector font with a size and colour, either around a font already in hand or by fetching
' it from the game's content manager by file name. Constructors that receive a font mark the
' object loaded, so a later Load returns at once. The others leave fetching to Load, which runs
' the content pipeline once and then sets IsLoaded. The narrowing conversion hands back the
' wrapped font.
Imports Microsoft.Xna.Framework
Imports Ixteria.Resources.ContentReader

Public Class VectorFontObject : Inherits ResourceObjectBase

    Public Property Size As Integer = 0
    Public Property Color As Color = Color.Black

    Public Property Font As VectorFont.VectorFont

    Public Sub New()                '一般构造函数
    End Sub

    Public Sub New(name As String, fontFileName As String)
        MyBase.New(name, fontFileName)
        ' Named construction defaults to size 22, while the parameterless constructor keeps the
        ' property default of 0.
        Size = 22
    End Sub

    Public Sub New(name As String, fontFileName As String, g As Game)
        ' Chains through the name-only constructor first, so Size is already 22 when Load runs.
        Me.New(name, fontFileName)
        Me.Load(g)
    End Sub

    Public Sub New(name As String, fontFileName As String, spf As VectorFont.VectorFont, Optional fontSize As Integer = 22)
        MyBase.New(name, fontFileName)
        Font = spf
        Size = fontSize
        ' Marked loaded so that Load cannot replace the font supplied here.
        IsLoaded = True
    End Sub

    Public Sub New(name As String, fontFileName As String, spf As VectorFont.VectorFont, color As Color, Optional fontSize As Integer = 22)
        MyBase.New(name, fontFileName)
        Font = spf
        Size = fontSize
        Me.Color = color
        IsLoaded = True
    End Sub

    ''' <summary> 对资源进行实际装载，装载时进行一定的资源管理工作（避免重复装载等）。 </summary>
    Public Overrides Function Load(g As Game) As Boolean
        ' Repeat calls return True without fetching again.
        If IsLoaded Then Return True

        Font = g.Content.Load(Of VectorFont.VectorFont)(Me.FileName)
        IsLoaded = True
        Return True
    End Function

    Public Function MeasureString(text As String, rect As Rectangle) As List(Of Tuple(Of Char, Vector2))

    End Function

    ''' <summary>
    ''' Returns Font as held, which is Nothing until a font-taking constructor or Load has set it.
    ''' </summary>
    Public Shared Narrowing Operator CType(fo As VectorFontObject) As VectorFont.VectorFont
        Return fo.Font
    End Operator

End Class
