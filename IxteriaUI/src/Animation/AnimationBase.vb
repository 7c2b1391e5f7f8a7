' Base for property animations. BeginAnimation finds the named property on the target by
' reflection, resets Progress and adds the animation to the target's Animations collection. Each
' Updata call then moves Progress by one frame's share of Duration at the FPS rate. Subclasses
' step their own value, write it through TargetProperty and then call the base Updata. That call
' either ends the run through OnComplete or, with IsRepeat, reverses the direction held in
' Coefficient. Duration, FPS and a subclass's From must be set before BeginAnimation, because the
' step sizes are fixed there.
Imports Microsoft.Xna.Framework
Imports Ixteria.UI.Controls
Imports System.Reflection

Namespace Animation
''' <summary>
''' 动画基类
''' </summary>
''' <remarks></remarks>
Public MustInherit Class AnimationBase

#Region "触发事件"

    ''' <summary>
    ''' Raised from OnComplete with Nothing as its argument; a repeating run never reaches
    ''' OnComplete through Updata.
    ''' </summary>
    Public Event Complete As EventHandler

#End Region

#Region "变量"

    Private _Duration As TimeSpan
    ''' <summary>
    ''' 持续时间
    ''' </summary>
    Public Property Duration As TimeSpan
        Get
            Return _Duration
        End Get
        Set(ByVal value As TimeSpan)
            _Duration = value
        End Set
    End Property

    Private _TargetObject As IAnimatable
    ''' <summary>
    ''' 目标对象
    ''' </summary>
    Public Property TargetObject As IAnimatable
        Get
            Return _TargetObject
        End Get
        Set(ByVal value As IAnimatable)
            _TargetObject = value
        End Set
    End Property

    Private _EasingFunction As EasingFunctionBase
    ''' <summary>
    ''' 缓冲函数
    ''' </summary>
    Public Property EasingFunction As EasingFunctionBase
        Get
            Return _EasingFunction
        End Get
        Set(ByVal value As EasingFunctionBase)
            _EasingFunction = value
        End Set
    End Property

    Private _IsEnabled As Boolean = False
    ''' <summary>
    ''' 是否启用
    ''' </summary>
    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(ByVal value As Boolean)
            _IsEnabled = value
        End Set
    End Property

    Private _IsRepeat As Boolean
    ''' <summary>
    ''' 是否重复
    ''' </summary>
    Public Property IsRepeat As Boolean
        Get
            Return _IsRepeat
        End Get
        Set(ByVal value As Boolean)
            _IsRepeat = value
        End Set
    End Property

    Private _IsFinished As Boolean = False
    ''' <summary>
    ''' 是否完成
    ''' </summary>
    Public Property IsFinished As Boolean
        Get
            Return _IsFinished
        End Get
        Set(ByVal value As Boolean)
            _IsFinished = value
        End Set
    End Property

    ''' <summary>
    ''' Steps per second used by every step-size calculation; a change after BeginAnimation leaves
    ''' the steps already computed unchanged.
    ''' </summary>
    Private _FPS As Single = 60.0
    ''' <summary>
    ''' 帧率
    ''' </summary>
    Public Property FPS As Single
        Get
            Return _FPS
        End Get
        Set(ByVal value As Single)
            _FPS = value
        End Set
    End Property

    ''' <summary>
    ''' 目标属性名称
    ''' </summary>
    Protected _TargetPropertyName As String
    Public Property TargetPropertyName As String
        Get
            Return _TargetPropertyName
        End Get
        Protected Set(ByVal value As String)
            _TargetPropertyName = value
        End Set
    End Property

    ''' <summary>
    ''' 增量系数
    ''' </summary>
    Protected Coefficient As Integer = 1
    ''' <summary>
    ''' 动画进度
    ''' </summary>
    Protected Progress As Single
    ''' <summary>
    ''' 进度增量
    ''' </summary>
    Protected ProgressIncremental As Single
    ''' <summary>
    ''' 目标属性
    ''' </summary>
    Protected TargetProperty As PropertyInfo

#End Region

#Region "生命周期"

    ''' <summary>
    ''' 创建动画基础结构
    ''' </summary>
    Sub New()
        IsEnabled = False
        IsFinished = False
        FPS = 60
    End Sub

    Sub New(ByVal fps As Single)
        Me.IsEnabled = False
        Me.IsFinished = False
        Me.FPS = fps
    End Sub

#End Region

#Region "用于开始明星的方法"

    ''' <summary>
    ''' 开始动画
    ''' </summary>
    ''' <param name="TargetObject">目标对象</param>
    ''' <param name="TargetPropertyName">目标属性</param>
    Public Overridable Sub BeginAnimation(ByVal TargetObject As IAnimatable, ByVal TargetPropertyName As String)
        Me.TargetObject = TargetObject
        Me.TargetPropertyName = TargetPropertyName
        ' GetProperty with only a name matches public properties of the target's runtime type; no
        ' match throws a plain Exception before the animation is enabled or added to the target.
        Me.TargetProperty = Me.TargetObject.GetType.GetProperty(TargetPropertyName)
        If Me.TargetProperty Is Nothing Then
            Throw New Exception("Property not found.")
        End If
        ProgressIncremental = CalculateProgressIncremental(Duration)
        IsEnabled = True
        ' Progress restarts at 0 on each call, but Coefficient is not reset, so a repeating
        ' animation begun again keeps the direction it last had.
        Progress = 0
        TargetObject.Animations.Add(Me)
    End Sub

    Private Function CalculateProgressIncremental(ByVal Time As TimeSpan) As Single
        ' FPS steps a second, as the typed animations step their values. A 2-second Duration at
        ' FPS 60 gives 1/120, so Progress reaches 1 after 120 calls.
        Return 1.0F / CSng(Time.TotalSeconds * FPS)
    End Function

#End Region

    ''' <summary>
    ''' 动画完成时触发
    ''' </summary>
    Public Overridable Sub OnComplete()
        ' Clearing IsEnabled stops the subclasses' Updata overrides, which all check it first; the
        ' subclasses override this to write To before calling it.
        IsEnabled = False
        IsFinished = True
        RaiseEvent Complete(Me, Nothing)
    End Sub

    ''' <summary>
    ''' 更新动画
    ''' </summary>
    ''' <param name="gameTime">游戏时间</param>
    Public Overridable Sub Updata(ByVal gameTime As GameTime)
        If IsRepeat Then
            ' Direction flips only once Progress has already passed 0 or 1, checked before
            ' stepping, so a run overshoots by one step before turning back: with a step of 0.25,
            ' Progress goes 0.75, 1.0, 1.25, then flips to 1.0 and 0.75.
            If Progress > 1 Or Progress < 0 Then Coefficient = -Coefficient
            Progress += ProgressIncremental * Coefficient
        Else
            ' Completion is tested before this call's step, and subclasses step their value before
            ' calling here. At 120 frames, the call that finds Progress at 1 is about the 121st,
            ' and its extra step is overwritten by the To value that OnComplete writes.
            If Progress >= 1 Then OnComplete()
            Progress += ProgressIncremental * Coefficient
        End If

    End Sub

End Class
End Namespace
