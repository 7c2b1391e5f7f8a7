Imports Microsoft.Xna.Framework
Imports Ixteria.UI.Controls

Namespace Animation
''' <summary>
''' 颜色渐变动画
''' </summary>
''' <remarks></remarks>
Public Class ColorAnimation
    Inherits AnimationBase

#Region "变量"

    ''' <summary>
    ''' 起始颜色
    ''' </summary>
    Public From As Color?

    ''' <summary>
    ''' 目标颜色
    ''' </summary>
    Public [To] As Color

    ''' <summary>
    ''' 值
    ''' </summary>
    Private Value As Vector4

    ''' <summary>
    ''' 增量
    ''' </summary>
    Private Incremental As Vector4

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
    ''' <remarks></remarks>
    Sub New(ByVal fps As Single)
        MyBase.New(fps)
    End Sub

#End Region

#Region "计算"

    ''' <summary>
    ''' 计算增量
    ''' </summary>
    ''' <param name="Origin">起始颜色</param>
    ''' <param name="End">最终颜色</param>
    ''' <param name="Time">持续时间</param>
    ''' <returns>每帧增量</returns>
    ''' <remarks></remarks>
    Private Function CalculateIncremental(ByVal Origin As Color, ByVal [End] As Color, ByVal Time As TimeSpan) As Vector4
        Dim TotalFrames As Integer = Time.TotalSeconds * FPS
        Dim VOrigin As Vector4 = Origin.ToVector4()
        Dim VEnd As Vector4 = [End].ToVector4()
        Return (VEnd - VOrigin) / TotalFrames
    End Function

#End Region

    ''' <summary>
    ''' Starts from From, or else from the property's current value.
    ''' </summary>
    Public Overrides Sub BeginAnimation(ByVal TargetObject As IAnimatable, ByVal TargetPropertyName As String)
        MyBase.BeginAnimation(TargetObject, TargetPropertyName)
        Dim start As Color = If(From, CType(TargetProperty.GetValue(TargetObject, Nothing), Color))
        Value = start.ToVector4()
        Incremental = CalculateIncremental(start, [To], Duration)
    End Sub

    Public Overrides Sub OnComplete()
        ' Writing To exactly on completion removes any drift left by the per-frame steps.
        TargetProperty.SetValue(TargetObject, [To], Nothing)
        MyBase.OnComplete()
    End Sub

    Public Overrides Sub Updata(ByVal gameTime As GameTime)
        If IsEnabled Then
            If EasingFunction IsNot Nothing Then
                ' Easing receives and returns the increment boxed. A result of any type other than
                ' Vector4 fails the assignment.
                Incremental = EasingFunction.GetIncremental(Incremental, Progress, Duration)

            End If
            ' Coefficient is -1 on the reverse leg of a repeating animation.
            Value += Incremental * Coefficient
            ' Color(Vector4) reads X, Y, Z and W as red, green, blue and alpha in the 0–1 range.
            TargetProperty.SetValue(TargetObject, New Color(Value), Nothing)
            MyBase.Updata(gameTime)
        End If
    End Sub
End Class
End Namespace
