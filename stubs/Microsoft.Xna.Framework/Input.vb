' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework.Input and .Input.Touch): the mouse and the
' keyboard as seen by the game window, read from its WinForms form.
Imports System.Windows.Forms

Namespace Microsoft.Xna.Framework.Input

    Public Enum ButtonState
        Released = 0
        Pressed = 1
    End Enum

    ''' <summary>Key codes as Windows virtual-key codes (A is 65, Enter 13, LeftShift 160, ...).</summary>
    Public Enum Keys
        None = 0
        Back = 8
        Escape = 27
        Space = 32
        D0 = 48
        D9 = 57
        A = 65
        Z = 90
        LeftShift = 160
        RightShift = 161
    End Enum

    Public Structure MouseState
        Private ReadOnly m_x As Integer
        Private ReadOnly m_y As Integer
        Private ReadOnly m_scrollWheelValue As Integer
        Private ReadOnly m_leftButton As ButtonState
        Private ReadOnly m_rightButton As ButtonState

        Friend Sub New(x As Integer, y As Integer, scrollWheel As Integer, leftButton As ButtonState, rightButton As ButtonState)
            m_x = x
            m_y = y
            m_scrollWheelValue = scrollWheel
            m_leftButton = leftButton
            m_rightButton = rightButton
        End Sub

        ''' <summary>Relative to the top-left corner of the game window's client area.</summary>
        Public ReadOnly Property X As Integer
            Get
                Return m_x
            End Get
        End Property

        Public ReadOnly Property Y As Integer
            Get
                Return m_y
            End Get
        End Property

        ''' <summary>The wheel's total movement since the game started (120 a notch).</summary>
        Public ReadOnly Property ScrollWheelValue As Integer
            Get
                Return m_scrollWheelValue
            End Get
        End Property

        Public ReadOnly Property LeftButton As ButtonState
            Get
                Return m_leftButton
            End Get
        End Property

        Public ReadOnly Property RightButton As ButtonState
            Get
                Return m_rightButton
            End Get
        End Property
    End Structure

    Public NotInheritable Class Mouse
        Private Shared s_form As Form
        Private Shared s_scrollWheelValue As Integer

        Private Sub New()
        End Sub

        ''' <summary>Follows the wheel over the game's form.</summary>
        Friend Shared Sub Attach(form As Form)
            s_form = form
            s_scrollWheelValue = 0
            AddHandler form.MouseWheel, Sub(sender, e) If sender Is s_form Then s_scrollWheelValue += e.Delta
        End Sub

        ''' <summary>The pointer's position over the game window, its buttons and the wheel.</summary>
        Public Shared Function GetState() As MouseState
            Dim form = s_form
            If form Is Nothing OrElse form.IsDisposed Then Return New MouseState()
            Dim position = form.PointToClient(Control.MousePosition)
            Dim buttons = Control.MouseButtons
            Return New MouseState(position.X, position.Y, s_scrollWheelValue,
                                  If((buttons And MouseButtons.Left) <> 0, ButtonState.Pressed, ButtonState.Released),
                                  If((buttons And MouseButtons.Right) <> 0, ButtonState.Pressed, ButtonState.Released))
        End Function
    End Class

    Public Structure KeyboardState
        Private ReadOnly m_pressedKeys As Keys()

        Friend Sub New(pressedKeys As Keys())
            m_pressedKeys = pressedKeys
        End Sub

        ''' <summary>The keys held; an empty array when none.</summary>
        Public Function GetPressedKeys() As Keys()
            If m_pressedKeys Is Nothing Then Return New Keys() {}
            Return DirectCast(m_pressedKeys.Clone(), Keys())
        End Function

        Public Function IsKeyDown(key As Keys) As Boolean
            Return m_pressedKeys IsNot Nothing AndAlso m_pressedKeys.Contains(key)
        End Function
    End Structure

    Public NotInheritable Class Keyboard
        Private Shared ReadOnly s_pressed As New List(Of Keys)
        Private Shared s_form As Form

        Private Sub New()
        End Sub

        ''' <summary>Follows the keys pressed and released while the game's form has the focus.</summary>
        Friend Shared Sub Attach(form As Form)
            s_form = form
            AddHandler form.KeyDown, Sub(sender, e) If sender Is s_form Then Press(ToKey(e.KeyCode), True)
            AddHandler form.KeyUp, Sub(sender, e) If sender Is s_form Then Press(ToKey(e.KeyCode), False)
            AddHandler form.Deactivate, Sub(sender, e)
                                            SyncLock s_pressed
                                                s_pressed.Clear()
                                            End SyncLock
                                        End Sub
        End Sub

        ' WinForms key codes are virtual-key codes; the modifier keys count as their left-hand key.
        Private Shared Function ToKey(code As System.Windows.Forms.Keys) As Keys
            Select Case code
                Case System.Windows.Forms.Keys.ShiftKey : Return CType(160, Keys)
                Case System.Windows.Forms.Keys.ControlKey : Return CType(162, Keys)
                Case System.Windows.Forms.Keys.Menu : Return CType(164, Keys)
                Case Else : Return CType(CInt(code And System.Windows.Forms.Keys.KeyCode), Keys)
            End Select
        End Function

        Private Shared Sub Press(key As Keys, down As Boolean)
            SyncLock s_pressed
                If down AndAlso Not s_pressed.Contains(key) Then s_pressed.Add(key)
                If Not down Then s_pressed.Remove(key)
            End SyncLock
        End Sub

        Public Shared Function GetState() As KeyboardState
            SyncLock s_pressed
                Return New KeyboardState(s_pressed.ToArray())
            End SyncLock
        End Function
    End Class

    ''' <summary>Named by the project only for its assembly.</summary>
    Public NotInheritable Class GamePad
        Private Sub New()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Xna.Framework.Input.Touch

    Public Structure TouchCollection
        Private ReadOnly m_count As Integer
    End Structure

    Public Structure GestureSample
        Private ReadOnly m_timestamp As TimeSpan
    End Structure

End Namespace
