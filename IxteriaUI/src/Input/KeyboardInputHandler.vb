Imports Microsoft.Xna.Framework.Input
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Foundation.CompoentModel
Imports Ixteria.Foundation.Input

Imports Microsoft.Xna.Framework

Namespace Input
''' <summary>
''' Polls the keyboard on each update and compares the previous set of pressed keys with the current
''' one. The difference becomes KeyUp and KeyDown notifications. Each notification is sent twice:
''' once as a .NET event and once through OnDataArrived with the changed keys attached.
''' </summary>
Public Class KeyboardInputHandler
    Inherits InputHandler

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    ''' <summary>
    ''' Latest polled state. Update refreshes it before assigning PressedKeys, so arguments built in
    ''' the setter carry the new frame's state.
    ''' </summary>
    Private m_state As KeyboardState = New KeyboardState
    Private m_IsAnyKeyPressed As Boolean = False

    Public Property IsAnyKeyPressed As Boolean
        Get
            Return m_IsAnyKeyPressed
        End Get
        Set(ByVal value As Boolean)
            m_IsAnyKeyPressed = value
        End Set
    End Property

    ''' <summary>
    ''' Starts empty, so the first poll reports every held key as newly pressed.
    ''' </summary>
    Private m_PressedKeys() As Keys = New Keys() {}

    <Ixteria.Foundation.Messaging.MessageMapping({"KeyUp", "KeyDown"}, {MessageType.KeyUp, MessageType.KeyDown})>
    Public Property PressedKeys As Keys()
        Get
            Return m_PressedKeys
        End Get
        Set(ByVal value As Keys())
            'leaving keys
            Dim lastUpdatePressed = (From item In m_PressedKeys
                                     Where Not value.Contains(item)
                                     Select item).ToArray
            ' lastUpdatePressed holds keys that are in the old array but not in the new one. For
            ' example, old {A, B} and new {B, C} give {A} here and {C} in the second diff below.
            ' Only a non-empty set raises anything.
            If Not lastUpdatePressed.Length > 0 Then
            Else
                ' The event argument carries no key list. Only the OnDataArrived copy holds the
                ' released keys, under the name UpKeys, with Nothing as the old value.
                RaiseEvent KeyUp(Me, New KeyboradInputEventArgs(MessageType.KeyUp, Me.m_state, Nothing))
                Me.OnDataArrived(Me, New KeyboradInputEventArgs(MessageType.KeyUp, Me.m_state, New ChangedPropertyInf(Of Keys())("UpKeys", lastUpdatePressed, Nothing).ConvertToBase))
            End If
            'arrived keys
            Dim nowUpdatePressed = (From item In value
                                    Where Not Me.m_PressedKeys.Contains(item)
                                    Select item).ToArray
            If Not nowUpdatePressed.Length > 0 Then
            Else
                RaiseEvent KeyDown(Me, New KeyboradInputEventArgs(MessageType.KeyDown, Me.m_state, Nothing))
                Me.OnDataArrived(Me, New KeyboradInputEventArgs(MessageType.KeyDown, Me.m_state, New ChangedPropertyInf(Of Keys())("DownKeys", nowUpdatePressed, Nothing).ConvertToBase))
            End If

            ' Stored last because both diffs above read the previous array. Within one assignment,
            ' releases are raised before presses.
            Me.m_PressedKeys = value
        End Set
    End Property

    Public Event KeyUp(ByVal sender As Object, ByVal e As KeyboradInputEventArgs)
    Public Event KeyDown(ByVal sender As Object, ByVal e As KeyboradInputEventArgs)

    Public Overrides Sub Update(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        ' Nothing is polled while the game is inactive or the handler is disabled. The stored set
        ' stays as it was, so keys released meanwhile are reported on the first active poll.
        If Me.Game.IsActive And Me.Enabled Then
            Me.m_state = Keyboard.GetState
            PressedKeys = Me.m_state.GetPressedKeys
            ' Recomputed on every active poll, which overwrites any value set from outside.
            If PressedKeys.Length > 0 Then
                Me.IsAnyKeyPressed = True
            Else
                Me.IsAnyKeyPressed = False
            End If
        End If
    End Sub
End Class
End Namespace
