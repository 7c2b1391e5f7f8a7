' Event arguments for input messages. The base carries the pointer location, the message type and
' a Handled flag, and the mouse, keyboard and touch variants add their device state. All build on
' PropertyChangedEventArgs, and when the caller passes no changed-property info, it defaults to a
' Location entry with no values.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input
Imports Microsoft.Xna.Framework.Input.Touch
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Foundation.CompoentModel

Namespace Input
    Public Class InputEventArgs : Inherits PropertyChangedEventArgs(Of Object)

#Region "Properties"
        Public Property Location As Point
        Public Property Message As MessageType
        Public Property Handled As Boolean = False

#End Region

#Region "Methods"
        ''' <summary>
        ''' Initialize a input event arge
        ''' </summary>
        ''' <param name="p">Position of the input device</param>
        ''' <remarks></remarks>
        Sub New(p As Point, msg As MessageType, Optional cpi As IChangedPropertyInf(Of Object) = Nothing)
            ' The base receives the fixed name "Null" and Nothing; ChangedProperty is then
            ' replaced by cpi or by the default Location entry.
            MyBase.New("Null", Nothing)
            Me.Location = p
            Me.ChangedProperty = If(cpi IsNot Nothing, cpi, New ChangedPropertyInf(Of Object)("Location", Nothing, Nothing))
            Me.Message = msg
        End Sub

#End Region

    End Class

    Public Class MouseInputEventArgs : Inherits InputEventArgs

#Region "Properties"

        Public Property MouseState As MouseState
        Public Property MouseWheelDelta As Integer

#End Region

        ''' <summary>
        ''' Location is the pointer position held by the state.
        ''' </summary>
        Sub New(msg As MessageType, state As MouseState, Optional cpi As IChangedPropertyInf(Of Object) = Nothing)
            MyBase.New(New Point(state.X, state.Y), msg, cpi)
            Me.MouseState = state
        End Sub

    End Class

    Public Class KeyboradInputEventArgs : Inherits InputEventArgs

#Region "Properties"

        Public Property KeyboardState As KeyboardState
        ''' <summary>
        ''' The constructor does not set KeyValue, so callers assign it.
        ''' </summary>
        Public Property KeyValue As Keys

#End Region

        ''' <summary>
        ''' Keys have no position, so Location is the pointer position at the time of the event.
        ''' </summary>
        Sub New(msg As MessageType, state As KeyboardState, Optional cpi As IChangedPropertyInf(Of Object) = Nothing)
            ' Mouse.GetState is called twice, so X and Y come from two separate reads of the
            ' mouse.
            MyBase.New(New Point(Mouse.GetState().X, Mouse.GetState().Y), msg, cpi)
            Me.KeyboardState = state
        End Sub

    End Class

    Public Class TocuhPadInputEventArgs : Inherits InputEventArgs

#Region "Properties"

        Public Property TocuhState As TouchCollection
        Public Property Gesture As GestureSample

#End Region

        ''' <summary>
        ''' Unlike the mouse and keyboard forms, this takes its location from the caller and leaves
        ''' TocuhState and Gesture for the caller to set.
        ''' </summary>
        Sub New(p As Point, msg As MessageType, Optional cpi As IChangedPropertyInf(Of Object) = Nothing)
            MyBase.New(p, msg, cpi)
        End Sub

    End Class
End Namespace
