Imports Microsoft.Xna.Framework
Imports Ixteria.UI.Controls

Namespace Animation
''' <summary>
''' 三维向量渐变动画
''' </summary>
''' <remarks></remarks>
Public Class Vector3Animation
    Inherits AnimationBase

#Region "变量"

    ''' <summary>
    ''' 起始向量
    ''' </summary>
    Public From As Vector3?

    ''' <summary>
    ''' 目标向量
    ''' </summary>
    Public [To] As Vector3

    ''' <summary>
    ''' 值
    ''' </summary>
    Private Value As Vector3

    ''' <summary>
    ''' 增量
    ''' </summary>
    Private Incremental As Vector3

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

    ''' <summary>
    ''' 计算增量
    ''' </summary>
    ''' <param name="Origin">起始向量</param>
    ''' <param name="End">最终向量</param>
    ''' <param name="Time">持续时间</param>
    ''' <returns>增量</returns>
    Private Function CalculateIncremental(ByVal Origin As Vector3, ByVal [End] As Vector3, ByVal Time As TimeSpan) As Vector3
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
        Value = If(From, CType(TargetProperty.GetValue(TargetObject, Nothing), Vector3))
        Incremental = CalculateIncremental(Value, [To], Duration)
    End Sub

    Public Overrides Sub OnComplete()
        ' Sets the exact target at the end, since summed floating-point steps rarely land on To.
        TargetProperty.SetValue(TargetObject, [To], Nothing)
        MyBase.OnComplete()
    End Sub

    Public Overrides Sub Updata(ByVal gameTime As GameTime)
        If IsEnabled Then
            If EasingFunction IsNot Nothing Then
                ' The returned Object must be a Vector3 for the assignment to succeed.
                Incremental = EasingFunction.GetIncremental(Incremental, Progress, Duration)
            End If
            ' In repeat mode Coefficient flips sign at each end, turning the same step backwards.
            Value += Incremental * Coefficient
            TargetProperty.SetValue(TargetObject, Value, Nothing)
            ' Progress advances in the base call, after the value has been written.
            MyBase.Updata(gameTime)
        End If
    End Sub

#End Region

End Class
End Namespace
