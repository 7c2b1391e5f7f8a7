' Wraps a Texture2D with loading, scaling, anchor lookup and raw-pixel access. Textures come from
' the content pipeline, from a content manager's raw bytes, from image data in a byte array or
' stream, or from a texture already in hand. Whichever way it is made, the object ends up with
' IsLoaded set and Texture filled. Load and the Texture(g) property fill the texture lazily.
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework
Imports System.IO
Imports Ixteria.Foundation.Diagnostics

Public Class Texture2DObject
    Inherits ResourceObjectBase
    ' #The Texture2D object. 
    Public Property Texture() As Texture2D

    ' #Get the raw data from this Texture.
    Public Function GetData(Of T As Structure)() As T()
        Dim list(0) As T
        ' The array holds one element per pixel, for example 64 by 32 gives 2048. T has to match
        ' the texture's element size for GetData to succeed.
        Array.Resize(list, Me.Texture.Width * Me.Texture.Height)
        Texture.GetData(Of T)(list)
        Return list
    End Function

    ' # Gets the Texture2D object, if it's not initialized, perform the load operation.
    Public ReadOnly Property Texture(g As Microsoft.Xna.Framework.Game) As Texture2D
        Get
            ' Load returns early once IsLoaded is True, so an object marked loaded but with no
            ' texture still returns Nothing here.
            If Not Me.Texture Is Nothing Then
            Else
                Me.Load(g)
            End If
            Return Me.Texture
        End Get
    End Property

    ' #Initalizes a new instance of the Texture2DObject class.
    Public Sub New()
    End Sub

    ' #Initalizes a new instance of the Texture2DObject class.
    Public Sub New(ByVal name As String, ByVal fileName As String)
        MyBase.New(name, fileName)
    End Sub

    Public Sub New(ByVal name As String, ByVal fileName As String, ByVal texture As Texture2D)
        MyBase.New(name, fileName)

        Me.Texture = texture
        Me.IsLoaded = True
    End Sub

    Public Sub New(ByVal texture As RenderTarget2D)
        MyBase.New("", "")

        Me.Texture = texture
        Me.IsLoaded = True
    End Sub

    '# Initalizes a new instance of the Texture2DObject class and loads the texture.
    Public Sub New(ByVal name As String, ByVal fileName As String, ByVal game As Game)
        MyBase.New(name, fileName)
        Me.Load(game)
    End Sub

    ''' <summary>
    ''' Both sides are multiplied by the same ratio, so 0.5 on a 200 by 100 texture asks for 100 by
    ''' 50.
    ''' </summary>
    Public Function Scale(ByVal ratio As Single) As Texture2D
        If Not Texture Is Nothing Then
            Dim v = Me.Size
            Return Texture.Scale(v.X * ratio, v.Y * ratio)
        End If

        Return Nothing
    End Function

    ' #Stretch or compress the texture and return a new texture2d.
    ' #Sets true will keep the aspect ration of this texture2d when scale it.
    Public Function Scale(ByVal width As Int32, ByVal height As Int32, Optional ByVal aspectRatio As Boolean = False) As Texture2D
        If Not Texture Is Nothing Then
            Return Texture.Scale(width, height, aspectRatio)
        End If

        ' With no texture, Nothing is returned instead of throwing.
        Return Nothing
    End Function


    ' # get the anchor point.
    Public Function GetAnchorPoint(ByVal anchor As AnchorPoint) As Vector2
        ' Middle points use integer division, so a 5-pixel side gives 2. An enum value not listed
        ' falls through and returns a zero vector.
        Select Case anchor
            Case AnchorPoint.Center
                Return New Vector2((Texture.Width \ 2), (Texture.Height \ 2))
            Case AnchorPoint.LeftLower
                Return New Vector2(0, Texture.Height)
            Case AnchorPoint.LeftMiddle
                Return New Vector2(0, (Texture.Height \ 2))
            Case AnchorPoint.LeftUpper
                Return New Vector2(0, 0)
            Case AnchorPoint.RightLower
                Return New Vector2(Texture.Width, Texture.Height)
            Case AnchorPoint.RightMiddle
                Return New Vector2(Texture.Width, (Texture.Height \ 2))
            Case AnchorPoint.RightUpper
                Return New Vector2(Texture.Width, 0)
        End Select
    End Function

    ' # Generate Pure Color Texture Object. 
    Public Shared Function GetPureColorTexture(ByVal c As Color, ByVal width As Int32, ByVal height As Int32, ByVal g As GraphicsDevice) As Texture2D
        Return c.GetPureColorTexture(width, height, g)
    End Function

    ' # Generate Pure Color Texture Object. 
    Public Shared Function GetPureColorTextureObject(ByVal c As Color, ByVal width As Int32, ByVal height As Int32, ByVal g As GraphicsDevice) As Texture2DObject
        Dim tex = c.GetPureColorTexture(width, height, g)
        ' The object is named after the fixed name "Transparent", whatever color is passed in.
        Return New Texture2DObject("Transparent", "Transparent", tex)
    End Function

    Public Shared Function LoadFromData(ByVal g As GraphicsDevice, ByVal data As Byte(), Optional ByVal height As Int32 = -1, Optional ByVal width As Int32 = -1, Optional ByVal zoom As Boolean = True) As Texture2DObject
        ' The memory stream is disposed after loading, which the texture no longer needs.
        Using ms As New IO.MemoryStream(data)
            Return LoadFromStream(g, ms, height, width, zoom)
        End Using
    End Function

    Public Shared Function LoadFromStream(ByVal g As GraphicsDevice, ByVal stream As IO.Stream, Optional ByVal height As Int32 = -1, Optional ByVal width As Int32 = -1, Optional ByVal zoom As Boolean = True) As Texture2DObject
        Dim tex As Texture2D

        ' Resizing happens only when both height and width are given. Passing just one loads the
        ' image at its own size.
        If height <> -1 And width <> -1 Then
            tex = Texture2D.FromStream(g, stream, width, height, zoom)
        Else
            tex = Texture2D.FromStream(g, stream)
        End If

        tex.PreMultiplyAlphas

        Return New Texture2DObject("", "", tex)
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Texture Is Nothing Then
            If Not Texture.IsDisposed Then
                Try
                    Texture.Dispose()
                    Texture = Nothing
                Catch ex As Exception
                    Tracer.Default.TraceMessage(ex.Message & vbCrLf & ex.StackTrace.ToString)
                End Try
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub


    Public Shared Widening Operator CType(ByVal tex As Texture2D) As Texture2DObject
        ' The current date and time as text serves as the file name.
        Return New Texture2DObject("", Date.Now.ToString, tex)
    End Operator

    Public ReadOnly Property Size As Vector2
        Get
            Return Texture.GetSize
        End Get
    End Property

    Public Overrides Function Load(g As Microsoft.Xna.Framework.Game) As Boolean
        If Me.IsLoaded Then Return True

        Try
            ' The content pipeline is tried first. On any failure the raw file bytes are read
            ' through the content manager and decoded as an image, which requires Content to be a
            ' BasicContentManager.
            Me.Texture = g.Content.Load(Of Texture2D)(Me.FileName)
        Catch ex As Exception
            Using ms As New MemoryStream((CType(g.Content, ContentManagers.BasicContentManager)).LoadAllBytes(Me.FileName))
                Me.Texture = Texture2D.FromStream(g.GraphicsDevice, ms)
            End Using
        End Try

        ' IsLoaded is set only if one of the two loading routes succeeded; a failure in the
        ' fallback propagates to the caller.
        Me.IsLoaded = True

        Return True
    End Function

End Class
