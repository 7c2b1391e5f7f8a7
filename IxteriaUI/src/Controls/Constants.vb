Imports Ixteria.UI.Input

Namespace Controls
    ''' <summary>
    ''' Represents the border style of a control.
    ''' </summary>
    Public Enum BordStyle As Integer
        ''' <summary>
        ''' The explicit Integer values keep stored numbers stable if members are reordered.
        ''' </summary>
        None = 0
        Thick = 1
        Fixed3D = 2
    End Enum

    ''' <summary>
    ''' Represents how a control is docked in its container.
    ''' </summary>
    Public Enum DockType As Integer
        ''' <summary>
        ''' Free is 0, the value of an unassigned DockType.
        ''' </summary>
        Free = 0
        Left = 1
        Right = 2
        Bottom = 3
        Top = 4
    End Enum

    Public Delegate Sub KeyboardEventHandler(ByVal sender As Object, ByVal e As KeyboradInputEventArgs)
    Public Delegate Sub MouseEventHandler(ByVal sender As Object, ByVal e As MouseInputEventArgs)
    ''' <summary>
    ''' Wheel events use the same MouseInputEventArgs as other mouse events.
    ''' </summary>
    Public Delegate Sub MouseWheelEventHandler(ByVal sender As Object, ByVal e As MouseInputEventArgs)

    ''' <summary>
    ''' Represents the selection behaviour of a list.
    ''' </summary>
    Public Enum SelectionMode As Integer
        None = 0
        One = 1
        MultiSimple = 2
        MultiExtended = 3
    End Enum

    ''' <summary>
    ''' Represents how a control sizes its content.
    ''' </summary>
    Public Enum SizeMode As Integer
        ''' <summary>
        ''' Auto is 0, the value of an unassigned SizeMode.
        ''' </summary>
        Auto = 0
        Stretch = 1
        Normal = 2
    End Enum

End Namespace
