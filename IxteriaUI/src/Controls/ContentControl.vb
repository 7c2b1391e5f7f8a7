Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports System.Windows
Imports Ixteria.UI.Compoents

Namespace Controls

    ''' <summary>
    ''' Represents a control with a single piece of content.
    ''' </summary>
    Public Class ContentControl
        Inherits UIElementBase
        ''' <summary>
        ''' Backing field for Content.
        ''' </summary>
        Protected _ContentElement As UIElementBase
        Protected _ContentBounds As Rectangle
        ''' <summary>
        ''' X and Y are offsets and Z and W are width and height, each as a fraction of
        ''' AbsoluteBounds.
        ''' </summary>
        Protected _ContentBoundsPercentage As Vector4


        Public Sub New(g As Game)
            MyBase.New(g)
        End Sub

        Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            Name = Me.GetType.Name & "_" & Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid.ToByteArray)
        End Sub

        ''' <summary>
        ''' The Nothing parent is cast to Frame to choose a base constructor overload.
        ''' </summary>
        Sub New(Name As String)
            MyBase.New(Name, DirectCast(Nothing, Frame))
        End Sub

        Sub New(Name As String, Parent As UIElementBase)
            MyBase.New(Name, Parent)
        End Sub

        Public Overrides Sub Draw(SpriteBatch As SpriteBatch)
            If Not Content Is Nothing Then
                Content.Draw(SpriteBatch)
            End If
            MyBase.Draw(SpriteBatch)
        End Sub

        Public Overrides Sub Update(gameTime As GameTime)
            If Not Content Is Nothing Then
                Content.Update(gameTime)
            End If
            MyBase.Update(gameTime)
        End Sub

        ''' <summary>
        ''' Gets or sets the content of a ContentControl.
        ''' </summary>
        ''' <value>
        ''' A <see cref="UIElementBase"/> that contains the child content of this ContentControl.
        ''' </value>
        Public Property Content As UIElementBase
            Get
                Return _ContentElement
            End Get
            Set(value As UIElementBase)
                ' Assigning the same element again does nothing, so its Parent and DrawBounds are
                ' not re-applied. Assigning Nothing does not clear the old element's Parent.
                If Not value Is _ContentElement Then
                    _ContentElement = value
                    If Not value Is Nothing Then
                        ' New content is adopted as a child and immediately takes the current
                        ' ContentBounds.
                        value.Parent = Me
                        value.DrawBounds = ContentBounds
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the absolute drawing bounds of the content presenter.
        ''' </summary>
        ''' <value>
        ''' A <see cref="T:Microsoft.Xna.Framework.Rectangle"/> that contains the absolute drawing bounds of the content presenter.
        ''' </value>
        Public Property ContentBounds As Rectangle
            Get
                Return _ContentBounds
            End Get
            Set(value As Rectangle)
                ' Content is only pushed new bounds on a change, so setting an equal rectangle
                ' does not undo bounds changed directly on the content.
                If _ContentBounds <> value Then
                    _ContentBounds = value
                    If Not Content Is Nothing Then
                        Content.DrawBounds = value
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a similar class to ContentBounds except ContentBoundsPercentage is in percentage.
        ''' </summary>
        ''' <value>
        ''' A <see cref="T:Microsoft.Xna.Framework.Vector4"/> that contains the percentage of the drawing bounds of the ContentPresenter.
        ''' </value>
        Public Property ContentBoundsPercentage As Vector4
            Get
                Return _ContentBoundsPercentage
            End Get
            Set(value As Vector4)
                If _ContentBoundsPercentage <> value Then
                    _ContentBoundsPercentage = value
                    ' Bounds are computed once from the current AbsoluteBounds and do not follow
                    ' it later. For bounds (100,50,200,80) and (0.1,0.25,0.5,0.5) the result is
                    ' (120,70,100,40). CInt rounds halves to even.
                    ContentBounds = New Rectangle(AbsoluteBounds.X + CInt(AbsoluteBounds.Width * value.X), AbsoluteBounds.Y + CInt(AbsoluteBounds.Height * value.Y), CInt(AbsoluteBounds.Width * value.Z), CInt(AbsoluteBounds.Height * value.W))
                End If
            End Set
        End Property
    End Class
End Namespace
