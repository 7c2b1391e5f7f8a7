' Wraps a Video resource with loop and volume settings, either taking a ready Video or loading one
' through the game's content manager by file name. IsLoaded gates Load, so content is fetched only
' once. The Video-taking and Game-taking constructors both end up loaded. LoadFromData wraps a
' byte array in a memory stream and passes it to LoadFromStream.
Imports System.IO
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Media

Public Class VideoObject : Inherits ResourceObjectBase

    Public Property IsLoop As Boolean               ' 是否重复播放
    Public Property Volume As Single                ' 默认音量
    Public Property Video As Video

    Public Sub New()           '一般构造函数
    End Sub

    Public Sub New(name As String, fileName As String)
        MyBase.New(name, fileName)
    End Sub

    Public Sub New(name As String, fileName As String, v As Video)
        MyBase.New(name, fileName)
        Me.Video = v
        ' Flagged loaded so that a later Load keeps the supplied Video.
        IsLoaded = True
    End Sub

    Public Sub New(name As String, fileName As String, game As Game)
        MyBase.New(name, fileName)
        ' IsLoaded is still False here, so this call always goes to the content manager.
        Me.Load(game)
    End Sub

    ''' <summary> 对资源进行实际装载，装载时进行一定的资源管理工作（避免重复装载等）。 </summary>
    Public Overrides Function Load(g As Game) As Boolean
        If IsLoaded Then Return True

        Video = g.Content.Load(Of Video)(Me.FileName)
        IsLoaded = True
        Return True
    End Function

    Public Shared Function LoadFromStream(name As String, filename As String, stream As IO.Stream) As VideoObject

    End Function

    Public Shared Function LoadFromData(name As String, filename As String, data As Byte()) As VideoObject
        ' The stream is disposed as soon as LoadFromStream returns, so the returned object must
        ' not read from it afterwards.
        Using ms As New MemoryStream(data)
            Return LoadFromStream(name, filename, ms)
        End Using
    End Function

End Class
