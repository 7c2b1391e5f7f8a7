' Animates a Rectangle property by moving its location and size separately toward To. Both are
' kept as float vectors between frames, and the Rectangle is rebuilt on each write.
Imports Microsoft.Xna.Framework
Imports Ixteria.UI.Controls

Namespace Animation
''' <summary>
''' 矩形渐变动画
''' </summary>
''' <remarks></remarks>
Public Class RectangleAnimation
    Inherits AnimationBase

#Region "变量"

    ''' <summary>
    ''' 起始矩形
    ''' </summary>
    Public From As Rectangle?

    ''' <summary>
    ''' 目标矩形
    ''' </summary>
    Public [To] As Rectangle

    ''' <summary>
    ''' 位置增量
    ''' </summary>
    Private LocationIncremental As Vector2
    ''' <summary>
    ''' 位置值
    ''' </summary>
    Private LocationValue As Vector2
    ''' <summary>
    ''' 大小增量
    ''' </summary>
    Private SizeIncremental As Vector2
    ''' <summary>
    ''' 大小值
    ''' </summary>
    Private SizeValue As Vector2

#End Region

#Region "生命周期"

    ''' <summary>
    ''' 初始化
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' 初始化
    ''' </summary>
    ''' <param name="fps">帧率</param>
    Sub New(ByVal fps As Single)
        MyBase.New(fps)
    End Sub

#End Region

#Region "计算"

    Private Sub CalculateIncremental(ByVal Origin As Rectangle, ByVal [End] As Rectangle, ByVal Time As TimeSpan)
        ' With 1 s at 60 FPS, TotalFrames is 60, so moving X from 0 to 30 steps by 0.5 per frame.
        Dim TotalFrames As Integer = Time.TotalSeconds * FPS
        LocationIncremental = (New Vector2([End].X, [End].Y) - New Vector2(Origin.X, Origin.Y)) / TotalFrames
        SizeIncremental = (New Vector2([End].Width, [End].Height) - New Vector2(Origin.Width, Origin.Height)) / TotalFrames
    End Sub

#End Region

    ''' <summary>
    ''' Starts from From, or else from the property's current value.
    ''' </summary>
    Public Overrides Sub BeginAnimation(ByVal TargetObject As IAnimatable, ByVal TargetPropertyName As String)
        MyBase.BeginAnimation(TargetObject, TargetPropertyName)
        ' From has no default, so unless it is set the animation starts from the property's
        ' current rectangle.
        Dim start As Rectangle = If(From, CType(TargetProperty.GetValue(TargetObject, Nothing), Rectangle))
        LocationValue = New Vector2(start.X, start.Y)
        SizeValue = New Vector2(start.Width, start.Height)
        CalculateIncremental(start, [To], Duration)
    End Sub

    Public Overrides Sub OnComplete()
        TargetProperty.SetValue(TargetObject, [To], Nothing)
        MyBase.OnComplete()
    End Sub

    Public Overrides Sub Updata(ByVal gameTime As GameTime)
        If IsEnabled Then
            If EasingFunction IsNot Nothing Then
                ' Location and size steps pass through the easing function separately, each as a
                ' Vector2 handed over and returned as Object.
                LocationIncremental = EasingFunction.GetIncremental(LocationIncremental, Progress, Duration)
                SizeIncremental = EasingFunction.GetIncremental(SizeIncremental, Progress, Duration)
            End If
            ' Accumulating in floats keeps fractional steps: at 0.5 per frame X goes 0.5, 1.0,
            ' 1.5. The Rectangle built from these each frame converts them to Integer, and a
            ' Rectangle alone could not keep the halves.
            LocationValue += LocationIncremental * Coefficient
            SizeValue += SizeIncremental * Coefficient
            TargetProperty.SetValue(TargetObject, AnimationHelper.CreatRect(LocationValue, SizeValue), Nothing)
            MyBase.Updata(gameTime)
        End If
    End Sub

End Class
End Namespace
