' Holds a SpriteFont with a size and color, loading it through the content pipeline on demand, and
' lays out per-character positions for a string inside a box. MeasureString measures the whole
' string first. If it fits the box width, it places characters on one line. Otherwise it finds how
' many characters fit on a line and wraps by that fixed count.
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework

Public Class FontObject
    Inherits ResourceObjectBase
    ' # The size  of the font. 
    Public Property Size As Int32
    ' # The color of the Font. 
    Public Property Color As Color
    '# The Font. 
    Public Property Font As SpriteFont

    Public Sub New()
        Me.Size = 0
        ' Size stays 0 for the parameterless form, while the named forms default to 22.
        Me.Color = Color.Black
    End Sub

    Public Sub New(ByVal name As String, ByVal fontFileName As String)
        MyBase.New(name, fontFileName)
        Me.Size = 22
        Me.Color = Color.Black
    End Sub

    Public Sub New(ByVal name As String, ByVal fontFileName As String, ByVal g As Microsoft.Xna.Framework.Game)
        Me.New(name, fontFileName)
        ' Loading right away leaves the font ready, provided the content manager can find
        ' fontFileName.
        Me.Load(g)
    End Sub

    Public Sub New(ByVal name As String, ByVal fontFileName As String, ByVal spf As SpriteFont, Optional ByVal fontSize As Int32 = 22)
        MyBase.New(name, fontFileName)

        Me.Font = spf
        Me.Size = fontSize
        Me.Color = Color.Black
        ' The font is passed in, so the object counts as loaded and Load will not reach the
        ' content pipeline.
        Me.IsLoaded = True
    End Sub

    Public Sub New(ByVal name As String, ByVal fontFileName As String, ByVal spf As SpriteFont, ByVal color As Color, Optional ByVal fontSize As Int32 = 22)
        MyBase.New(name, fontFileName)

        Me.Font = spf
        Me.Size = fontSize
        Me.Color = color
        Me.IsLoaded = True
    End Sub

    ' #Load font
    Public Overrides Function Load(g As Microsoft.Xna.Framework.Game) As Boolean
        ' A loaded object returns at once, even if Font was later set to Nothing.
        If Me.IsLoaded Then Return True

        Me.Font = g.Content.Load(Of SpriteFont)(Me.FileName)
        Me.IsLoaded = True
        Return True
    End Function

    Public Function MeasureString(ByVal text As String, ByVal rect As Rectangle) As List(Of Tuple(Of Char, Vector2))
        Dim positions As New List(Of Tuple(Of Char, Vector2))
        ' The whole string is measured once to choose between one line and wrapped layout.
        Dim v2s As Vector2 = Me.Font.MeasureString(text)

        If v2s.X > rect.Width Then
            Dim scale = v2s.X / rect.Width + 0.5 Mod 1
            ' Counts characters until their summed width reaches the box width or the text ends
            ' (kerning can make the whole narrower than its characters). For a width of 100
            ' and 30-pixel glyphs the totals are 30, 60, 90 and 120, so the result is 4.
            Dim maxChars = (Function() As Int32
                                   Dim index As Int32 = 0
                                   Dim total As Int32 = 0
                                   While total < rect.Width AndAlso index < text.Length
                                       total += Me.Font.MeasureString(text(index)).X
                                       index += 1
                                   End While
                                   Return index
                               End Function)()
            Dim width As Int32 = 0
            Dim height As Int32 = 0
            Dim line As Int32 = 0
            ' rect.Width must be positive. Otherwise maxChars is 0 and the Mod below divides by
            ' zero.
            For index As Int32 = 0 To text.Length - 1
                Dim c As Char = text(index)
                Dim current As Int32 = index + 1
                ' Every maxChars-th character opens a new line. With maxChars 4, the character at
                ' index 3 gives column 0, so line becomes 1 and it is placed at X 0.
                Dim column As Int32 = current Mod maxChars
                Dim v As Vector2 = Me.Font.MeasureString(c)

                If column = 0 Then
                    line += 1
                    width = 0
                Else
                    ' The stored X is the running right edge after this character, not its left
                    ' edge.
                    width += v.X
                End If
                height = v.Y * line
                positions.Add(New Tuple(Of Char, Vector2)(c, New Vector2(width, height)))
            Next
        Else
            Dim width As Int32 = 0
            Dim height As Int32 = 0

            ' Fitting text stays on one line at Y 0, and each X is the cumulative right edge.
            For Each c In text
                Dim v2 As Vector2 = Me.Font.MeasureString(c)

                width += v2.X
                positions.Add(New Tuple(Of Char, Vector2)(c, New Vector2(width, height)))
            Next
        End If

        Return positions
    End Function

    Public Shared Narrowing Operator CType(ByVal fo As FontObject) As SpriteFont
        ' The conversion hands back the wrapped font as is, which is Nothing if it has not been
        ' loaded.
        Return fo.Font
    End Operator
End Class
