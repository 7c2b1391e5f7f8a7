Imports Microsoft.Xna.Framework.Input
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Foundation.Input
Imports Ixteria.Foundation.CompoentModel

Imports Microsoft.Xna.Framework

Namespace Input
''' <summary>
''' Polls the mouse at most once per MouseSensitive milliseconds. It raises down, up, wheel and move
''' notifications when a button or the position changes or the wheel moves. Each notification goes
''' both to a .NET event and to OnDataArrived.
''' </summary>
Public Class MouseInputHandler
    Inherits InputHandler

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    ''' <summary>
    ''' Last polled state. Update replaces it before assigning the properties, so every argument
    ''' built in the setters carries the current poll's state.
    ''' </summary>
    Private m_state As MouseState
    Private m_left As ButtonState
    <Ixteria.Foundation.Messaging.MessageMapping({"Click", "MouseDown", "MouseUp"}, {MessageType.MouseLeftDown, MessageType.MouseLeftDown, MessageType.MouseLeftUp})>
    Public Property LeftButtonState As ButtonState
        Get
            Return m_left
        End Get
        Set(ByVal value As ButtonState)
            ' ButtonState has two values, so any change is either a press or a release. Assigning
            ' the same value raises nothing.
            If Not m_left = value Then
                ' Released to Pressed is a press; the other branch is the Pressed to Released
                ' change. The same argument object, holding old and new state, goes to both the
                ' event and OnDataArrived.
                If m_left = ButtonState.Released And value = ButtonState.Pressed Then
                    Dim args = GenerateMouseInputEventArgs(Of ButtonState)(MessageType.MouseLeftDown, "LeftButtonState", ButtonState.Released, ButtonState.Pressed)
                    RaiseEvent MouseDown(Me, args)
                    OnDataArrived(Me, args)
                Else
                    Dim args = GenerateMouseInputEventArgs(Of ButtonState)(MessageType.MouseLeftUp, "LeftButtonState", ButtonState.Pressed, ButtonState.Released)
                    RaiseEvent MouseUp(Me, args)
                    OnDataArrived(Me, args)
                End If
            Else
                '没有状态变化
            End If
            m_left = value
        End Set
    End Property

    Private m_right As ButtonState
    <Ixteria.Foundation.Messaging.MessageMapping({"MouseDown", "MouseUp"}, {MessageType.MouseRightDown, MessageType.MouseRightUp})>
    Public Property RightButtonState As ButtonState
        Get
            Return m_right
        End Get
        Set(ByVal value As ButtonState)
            ' Same rule as the left button, using the right-button message types.
            If Not m_right = value Then
                If m_right = ButtonState.Released And value = ButtonState.Pressed Then
                    Dim args = GenerateMouseInputEventArgs(Of ButtonState)(MessageType.MouseRightDown, "RightButtonState", ButtonState.Released, ButtonState.Pressed)
                    RaiseEvent MouseDown(Me, args)
                    OnDataArrived(Me, args)
                Else
                    Dim args = GenerateMouseInputEventArgs(Of ButtonState)(MessageType.MouseRightUp, "RightButtonState", ButtonState.Pressed, ButtonState.Released)
                    RaiseEvent MouseUp(Me, args)
                    OnDataArrived(Me, args)
                End If
            Else
                '没有状态变化
            End If
            m_right = value
        End Set
    End Property

    Private m_wheelDelta As Integer
    <Ixteria.Foundation.Messaging.MessageMapping({"MouseWheel"}, {MessageType.MouseWheel})>
    Public Property MouseWheelDelta As Integer
        Get
            Return m_wheelDelta
        End Get
        Set(ByVal value As Integer)
            ' The value is the wheel change since the previous poll, not a position. Any non-zero
            ' value is reported, even when it equals the last one, and zero is stored silently.
            If value <> 0 Then
                '产生鼠标事件
                RaiseEvent MouseWheel(Me, New MouseInputEventArgs(MessageType.MouseWheel, m_state, Nothing) With {.MouseWheelDelta = value})
                ' Unlike the event argument above, the OnDataArrived copy also records the delta,
                ' with 0 as the old value.
                OnDataArrived(Me, New MouseInputEventArgs(MessageType.MouseWheel, m_state, New ChangedPropertyInf(Of Object)("MouseWheelDelta", value, 0)) With {.MouseWheelDelta = value})
            End If
            m_wheelDelta = value
        End Set
    End Property

    Private m_location As Point
    <Ixteria.Foundation.Messaging.MessageMapping({"MouseMove"}, {MessageType.MouseMove})>
    Public Property Location As Point
        Get
            Return m_location
        End Get
        Set(ByVal value As Point)
            ' Only a real change of position raises MouseMove. The OnDataArrived copy records both
            ' the new point and the previous one.
            If Not m_location = value Then
                RaiseEvent MouseMove(Me, New MouseInputEventArgs(MessageType.MouseMove, Me.m_state, Nothing))
                OnDataArrived(Me, New MouseInputEventArgs(MessageType.MouseMove, Me.m_state, New ChangedPropertyInf(Of Point)("Location", value, m_location).ConvertToBase))
            End If
            m_location = value
        End Set
    End Property

    Private m_lastUpdateTime As TimeSpan
    ''' <summary>
    ''' Minimum gap in milliseconds between processed polls. The default of 0 lets every Update
    ''' through.
    ''' </summary>
    Private _MouseSensitive As Integer
    Public Property MouseSensitive As Integer
        Get
            Return _MouseSensitive
        End Get
        Set(ByVal value As Integer)
            _MouseSensitive = value
        End Set
    End Property

    Public Event MouseDown(ByVal sender As Object, ByVal e As MouseInputEventArgs)
    Public Event MouseUp(ByVal sender As Object, ByVal e As MouseInputEventArgs)
    Public Event MouseMove(ByVal sender As Object, ByVal e As MouseInputEventArgs)
    Public Event MouseWheel(ByVal sender As Object, ByVal e As MouseInputEventArgs)

    Public Overrides Sub Update(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        ' Throttle example: with MouseSensitive 50 and the last processed poll at 1000 ms, a call
        ' at 1030 ms returns at once and a call at 1060 ms proceeds. The timestamp advances only
        ' when the game is active and the handler is enabled.
        If (gameTime.TotalGameTime - m_lastUpdateTime).TotalMilliseconds < MouseSensitive Then Return
        If Me.Game.IsActive And Me.Enabled Then
            ' Read before the state is replaced, because ScrollWheelValue is cumulative. A change
            ' from 240 to 360 gives a delta of 120.
            Dim lastscrollValue = Me.m_state.ScrollWheelValue
            Me.m_state = Mouse.GetState
            Dim viewport = Me.Game.GraphicsDevice.Viewport
            ' Outside the title-safe area no property is assigned, yet m_state is still replaced.
            ' Wheel movement there is absorbed into the baseline, and button changes surface only
            ' when the cursor comes back inside.
            If viewport.TitleSafeArea.Contains(New Point(m_state.X, m_state.Y)) Then
                '修改值
                LeftButtonState = Me.m_state.LeftButton
                RightButtonState = Me.m_state.RightButton
                MouseWheelDelta = Me.m_state.ScrollWheelValue - lastscrollValue
                Location = New Point(m_state.X, m_state.Y)
            End If
            m_lastUpdateTime = gameTime.TotalGameTime
        End If
    End Sub

    ''' <summary>
    ''' Wraps the change as ChangedPropertyInf(Of Object) with the new value before the old one, the
    ''' same argument order used for Location.
    ''' </summary>
    Private Function GenerateMouseInputEventArgs(Of T)(ByVal msg As MessageType, ByVal pName As String, ByVal oldValue As T, ByVal newValue As T) As MouseInputEventArgs
        Return New MouseInputEventArgs(msg, m_state,
                                       New ChangedPropertyInf(Of Object)(pName, newValue, oldValue))
    End Function
End Class

End Namespace
