' Animates a Vector4 property, moving all four components by one fixed step vector per frame from
' a start value toward To.
Imports Microsoft.Xna.Framework
Imports Ixteria.UI.Controls

Namespace Animation
''' <summary>
''' 四维向量渐变动画
''' </summary>
''' <remarks></remarks>
Public Class Vector4Animation
    Inherits AnimationBase

#Region "变量"

    ''' <summary>
    ''' 起始向量
    ''' </summary>
    Public From As Vector4?
    ''' <summary>
    ''' 目标向量
    ''' </summary>
    Public [To] As Vector4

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
    Sub New(ByVal fps As Single)
        MyBase.New(fps)
    End Sub

#End Region

#Region "计算"

    Private Function CalculateIncremental(ByVal Origin As Vector4, ByVal [End] As Vector4, ByVal Time As TimeSpan) As Vector4
        ' The frame count is converted to Integer: 0.5 s at 60 FPS gives 30, so going from
        ' (0,0,0,0) to (1,1,1,1) steps by 1/30 in each component.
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
        ' If From is Nothing, the property's current value is read through TargetProperty and
        ' converted to Vector4; a property holding another type fails this conversion.
        Value = If(From, CType(TargetProperty.GetValue(TargetObject, Nothing), Vector4))
        Incremental = CalculateIncremental(Value, [To], Duration)
    End Sub

    Public Overrides Sub OnComplete()
        TargetProperty.SetValue(TargetObject, [To], Nothing)
        MyBase.OnComplete()
    End Sub

    Public Overrides Sub Updata(ByVal gameTime As GameTime)
        If IsEnabled Then
            If EasingFunction IsNot Nothing Then
                ' When easing is set, it replaces the stored step each frame, so its change
                ' carries into every later frame rather than applying once.
                Incremental = EasingFunction.GetIncremental(Incremental, Progress, Duration)
            End If
            Value += Incremental * Coefficient
            TargetProperty.SetValue(TargetObject, Value, Nothing)
            MyBase.Updata(gameTime)
        End If
    End Sub

#End Region

End Class
End Namespace
