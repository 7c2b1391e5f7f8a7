Imports Ixteria.UI.Styles
Imports Microsoft.Xna.Framework.Input
Namespace Controls
    ''' <summary>
    ''' Label subclass whose constructors and Initialize pass straight through to Label; the keys
    ''' it gets edit its Text.
    ''' </summary>
    Public Class TextBox
        Inherits Label

        Public Sub New(g As Microsoft.Xna.Framework.Game)
            MyBase.New(g)
        End Sub

        Public Sub New(Parent As UIElementBase)
            MyBase.New(Parent)
        End Sub

        Public Sub New(Name As String, TextStyle As TextStyle)
            MyBase.New(Name, TextStyle)
        End Sub

        Public Sub New(Name As String, TextStyle As TextStyle, Parent As UIElementBase)
            MyBase.New(Name, TextStyle, Parent)
        End Sub

        Protected Overrides Sub Initialize()
            MyBase.Initialize()
        End Sub

        ''' <summary>
        ''' A letter, digit or space key appends its character (a letter upper-case only while Shift
        ''' is held); Back removes the last character.
        ''' </summary>
        Private Sub TextBox_KeyDown(sender As Object, e As Ixteria.UI.Input.KeyboradInputEventArgs) Handles Me.KeyDown
            Dim key = e.KeyValue
            If key = Keys.Back Then
                If Text.Length > 0 Then Text = Text.Remove(Text.Length - 1)
            ElseIf key >= Keys.A AndAlso key <= Keys.Z Then
                Dim shift = e.KeyboardState.IsKeyDown(Keys.LeftShift) OrElse e.KeyboardState.IsKeyDown(Keys.RightShift)
                Text &= If(shift, ChrW(key), Char.ToLower(ChrW(key)))
            ElseIf (key >= Keys.D0 AndAlso key <= Keys.D9) OrElse key = Keys.Space Then
                Text &= ChrW(key)
            End If
            ' What is typed stays shown in full, also after Back rebuilds the lines (a rebuilt
            ' text restarts the Label's reveal at 0).
            Progress = 1
        End Sub
    End Class
End Namespace
