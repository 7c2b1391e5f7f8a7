' Animates a Single property from a start value toward To in equal per-frame steps, never stepping
' past To and leaving the exact final value to OnComplete.
Imports Microsoft.Xna.Framework
Imports Ixteria.UI.Controls

Namespace Animation
''' <summary>
''' 浮点数渐变动画
''' </summary>
''' <remarks></remarks>
Public Class FloatAnimation
    Inherits AnimationBase

#Region "变量"

    ''' <summary>
    ''' 起始值
    ''' </summary>
    Public From As Single? = 0.0F
    ''' <summary>
    ''' 目标值
    ''' </summary>
    Public [To] As Single = 0.0F

    ''' <summary>
    ''' 增量
    ''' </summary>
    Private Incremental As Single = 0.0F
    ''' <summary>
    ''' 值
    ''' </summary>
    Private Value As Single

#End Region

#Region "生命周期"

    ''' <summary>
    ''' 创建一个浮点数的渐变动画
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal fps As Single)
        MyBase.New(fps)
    End Sub

#End Region

#Region "计算"

    Private Function CalculateIncremental(ByVal Origin As Single, ByVal [End] As Single, ByVal Time As TimeSpan) As Single
        ' The frame count is converted to Integer; 2 s at 60 FPS gives 120, so going from 0 to 10
        ' steps by 1/12.
        Dim TotalFrames As Integer = Time.TotalSeconds * FPS
        Return ([End] - Origin) / TotalFrames
    End Function

#End Region

    ''' <summary>
    ''' Starts from From, or else from the property's current value.
    ''' </summary>
    Public Overrides Sub BeginAnimation(ByVal TargetObject As IAnimatable, ByVal TargetPropertyName As String)
        MyBase.BeginAnimation(TargetObject, TargetPropertyName)
        ' From defaults to 0 rather than Nothing, so the property's current value is read only
        ' when From has been set to Nothing.
        Value = If(From, CSng(TargetProperty.GetValue(TargetObject, Nothing)))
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
            ' A step is written only while at least a whole step remains to To, so the value never
            ' passes To; the base Updata still advances Progress and ends the run.
            If Math.Abs([To] - Value) >= Math.Abs(Incremental * Coefficient) Then
                Value += (Incremental * Coefficient)
                TargetProperty.SetValue(TargetObject, Value, Nothing)
            End If
            MyBase.Updata(gameTime)
        End If
    End Sub

End Class
End Namespace
