' Contract for objects that run animations: begin and end events carrying the AnimationBase
' concerned, an On method for each event, and the list of animations currently on the object.
Option Strict On

Namespace Animation
    Public Interface IAnimatable
        Event AnimationBegin(ByVal sender As Object, ByVal e As System.EventArgs(Of AnimationBase))
        Event AnimationEnd(ByVal sender As Object, ByVal e As System.EventArgs(Of AnimationBase))

        Sub OnAnimationBegin(ByVal sender As Object, ByVal e As System.EventArgs(Of AnimationBase))
        Sub OnAnimationEnd(ByVal sender As Object, ByVal e As System.EventArgs(Of AnimationBase))

        ''' <summary>
        ''' The animations running on this object; BeginAnimation adds itself here.
        ''' </summary>
        Property Animations As List(Of AnimationBase)
    End Interface
End Namespace
