' Animates a Vector2 property from a start vector toward To by adding a fixed step vector each
' frame, with OnComplete writing To exactly at the end.
Imports Microsoft.Xna.Framework
Imports Ixteria.UI.Controls

Namespace Animation
''' <summary>
''' 二维向量渐变动画
''' </summary>
''' <remarks></remarks>
Public Class Vector2Animation
    Inherits AnimationBase

#Region "变量"

    ''' <summary>
    ''' 起始向量
    ''' </summary>
    Public From As Vector2?
    ''' <summary>
    ''' 目标向量
    ''' </summary>
    Public [To] As Vector2

    ''' <summary>
    ''' 值
    ''' </summary>
    Private Value As Vector2
    ''' <summary>
    ''' 增量
    ''' </summary>
    Private Incremental As Vector2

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

    Private Function CalculateIncremental(ByVal Origin As Vector2, ByVal [End] As Vector2, ByVal Time As TimeSpan) As Vector2
        ' Example: from (0,0) to (60,30) over 1 s at 60 FPS, TotalFrames is 60 and the step is
        ' (1,0.5).
        Dim TotalFrames As Integer = Time.TotalSeconds * FPS
        Return ([End] - Origin) / TotalFrames
    End Function

#End Region

#Region "动画"

    ''' <summary>
    ''' Starts from From, or else from the property's current value.
    ''' </summary>
    Public Overrides Sub BeginAnimation(ByVal TargetObject As IAnimatable, ByVal TargetPropertyName As String)
        MyBase.BeginAnimation(TargetObject, TargetPropertyName)
        ' With From unset, the start is the property's current value, read after the base call has
        ' found TargetProperty.
        Value = If(From, CType(TargetProperty.GetValue(TargetObject, Nothing), Vector2))
        Incremental = CalculateIncremental(Value, [To], Duration)
    End Sub

    Public Overrides Sub OnComplete()
        TargetProperty.SetValue(TargetObject, [To], Nothing)
        MyBase.OnComplete()
    End Sub

    Public Overrides Sub Updata(ByVal gameTime As GameTime)
        If IsEnabled Then
            If EasingFunction IsNot Nothing Then
                Incremental = EasingFunction.GetIncremental(Incremental, Progress, Duration)
            End If
            ' Unlike the float animation, there is no bound check here: each call adds the step
            ' and writes the value, and a last step past To is replaced when OnComplete writes To.
            Value += Incremental * Coefficient
            TargetProperty.SetValue(TargetObject, Value, Nothing)
            MyBase.Updata(gameTime)
        End If
    End Sub

#End Region

End Class
End Namespace
