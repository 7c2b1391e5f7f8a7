Imports System.Reflection
Imports Ixteria.UI.Controls
Imports Ixteria.UI.Input
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input
Imports Xunit

''' <summary>
''' Input from the game window's mouse and keyboard handlers, through the game's message dispatch,
''' to the controls of the title page.
''' </summary>
Public Class InputTests

    Private Shared Function Form(game As GameRender) As System.Windows.Forms.Control
        Return System.Windows.Forms.Control.FromHandle(game.Window.Handle)
    End Function

    ''' <summary>
    ''' The pointer over this point of the window, then the left button as the mouse handler's
    ''' Update sets it from the mouse state.
    ''' </summary>
    Friend Shared Sub Click(game As GameRender, x As Integer, y As Integer)
        System.Windows.Forms.Cursor.Position = Form(game).PointToScreen(New System.Drawing.Point(x, y))
        Dim mouse = game.InputManager.InputHandlers.OfType(Of MouseInputHandler)().Single()
        mouse.LeftButtonState = ButtonState.Pressed
        mouse.LeftButtonState = ButtonState.Released
    End Sub

    ''' <summary>
    ''' What the window gets from WinForms: it becomes active, then a key goes down.
    ''' </summary>
    Friend Shared Sub PressKey(game As GameRender, key As System.Windows.Forms.Keys)
        Dim raise = Sub(name As String, e As EventArgs) GetType(System.Windows.Forms.Form).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form(game), {e})
        raise("OnActivated", EventArgs.Empty)
        raise("OnKeyDown", New System.Windows.Forms.KeyEventArgs(key))
    End Sub

    <Fact>
    Public Sub MousePress_InsideAButton_RaisesItsEvents_OutsideDoesNot()
        Dim game = DispatcherTests.StartAlone()
        Dim button As New Button(game.RootFrame.Content) With {.Location = New Vector2(100, 100), .Size = New Vector2(200, 50)}
        Dim events As New List(Of String)
        AddHandler button.MouseLeftButtonDown, Sub() events.Add("down")
        AddHandler button.MouseLeftButtonUp, Sub() events.Add("up")

        Click(game, 500, 400)
        Assert.Empty(events)
        Click(game, 150, 120)
        Assert.Equal({"down", "up"}, events)
        Assert.Equal(button.Style.ButtonTintColors(2), button.ButtonTintColor)
    End Sub

    <Fact>
    Public Sub Click_OnAButtonOverTheBackgroundImage_ReachesTheButtonFirst()
        Dim game = DispatcherTests.StartAlone()
        Dim lake = game.RootFrame.Content.Children.OfType(Of Image)().Single()
        Dim button As New Button(game.RootFrame.Content) With {.Location = New Vector2(100, 100), .Size = New Vector2(200, 50)}
        Dim events As New List(Of String)
        AddHandler lake.MouseLeftButtonDown, Sub() events.Add("image")
        AddHandler button.MouseLeftButtonDown, Sub() events.Add("button")

        Click(game, 150, 120)
        Assert.Equal({"button", "image"}, events)
    End Sub

    <Fact>
    Public Sub KeyPress_ReachesTheFocusedTextBox()
        Dim game = DispatcherTests.StartAlone()
        Dim page = game.RootFrame.Content
        Dim box As New TextBox(page) With {.Location = New Vector2(100, 300), .Size = New Vector2(300, 40)}
        Dim other As New TextBox(page) With {.Location = New Vector2(100, 400), .Size = New Vector2(300, 40)}
        Dim boxKeys As New List(Of Keys), otherKeys As New List(Of Keys)
        AddHandler box.KeyDown, Sub(sender, e) boxKeys.Add(e.KeyValue)
        AddHandler other.KeyDown, Sub(sender, e) otherKeys.Add(e.KeyValue)

        Click(game, 150, 320)
        PressKey(game, System.Windows.Forms.Keys.A)
        game.Frame()
        Assert.Equal(CType(65, Keys), Assert.Single(boxKeys))
        Assert.Empty(otherKeys)
    End Sub

    <Fact>
    Public Sub Typing_IntoTheFocusedTextBox_EditsItsText()
        Dim game = DispatcherTests.StartAlone()
        Dim box As New TextBox(game.RootFrame.Content) With {.Location = New Vector2(100, 300), .Size = New Vector2(300, 40)}

        Click(game, 150, 320)
        ' Each key is held from then on, so Shift stays down for B and C.
        For Each key In {System.Windows.Forms.Keys.A, System.Windows.Forms.Keys.D1, System.Windows.Forms.Keys.Space, System.Windows.Forms.Keys.ShiftKey,
                         System.Windows.Forms.Keys.B}
            PressKey(game, key)
            game.Frame()
        Next
        ' A click on the text focuses its line; Back replaces that line, and what is left stays shown.
        Click(game, 105, 305)
        PressKey(game, System.Windows.Forms.Keys.Back)
        game.Frame()
        Assert.Equal(1.0F, box.Children.OfType(Of TextLine)().Single().Progress)
        ' The keys still reach the box with the pointer elsewhere.
        System.Windows.Forms.Cursor.Position = Form(game).PointToScreen(New System.Drawing.Point(700, 50))
        PressKey(game, System.Windows.Forms.Keys.C)
        game.Frame()
        Assert.Equal("a1 C", box.Text)
    End Sub

End Class
