Imports Microsoft.Xna.Framework

Namespace Animation
''' <summary>
''' 缓冲函数基础结构
''' </summary>
''' <remarks></remarks>
Public MustInherit Class EasingFunctionBase

    ''' <summary>
    ''' 修改增量
    ''' </summary>
    ''' <param name="Incremental">当前增量</param>
    ''' <param name="Progress">进度</param>
    ''' <param name="TotalTime">持续时间</param>
    ''' <returns>增量</returns>
    Public Overridable Function GetIncremental(ByVal Incremental As Object, ByVal Progress As Single, ByVal TotalTime As TimeSpan) As Object
        ' The default keeps the increment, which gives linear motion. Overrides must return the
        ' same type they receive.
        Return Incremental
    End Function

End Class
End Namespace
