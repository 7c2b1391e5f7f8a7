Imports Ixteria.UI.Styles
Namespace Controls
    ''' <summary>
    ''' Label subclass whose constructors and Initialize pass straight through to Label.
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

        Private Sub TextBox_KeyDown(sender As Object, e As Ixteria.UI.Input.KeyboradInputEventArgs) Handles Me.KeyDown
        End Sub
    End Class
End Namespace
