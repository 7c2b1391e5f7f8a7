' An abstract updatable input source. Derived classes implement Update and report input through
' OnDataArrived, which raises DataArraived to subscribers. It keeps the game it was built with, an
' update order and an enabled flag. The matching changed event is raised on every assignment, even
' when the value is the same.
Imports Ixteria.Foundation.Runtime
Imports Microsoft.Xna.Framework
Imports System.ComponentModel
Imports Microsoft.Xna.Framework.Input

Namespace Input
    Public MustInherit Class InputHandler : Implements Foundation.Runtime.IUpdateable, INotifyPropertyChanged

#Region "Fields"

        Public Event DataArraived(sender As Object, e As InputEventArgs)
        Public Event EnabledChanged(sender As Object, e As EventArgs) Implements Foundation.Runtime.IUpdateable.EnabledChanged
        Public Event UpdateOrderChanged(sender As Object, e As EventArgs) Implements Foundation.Runtime.IUpdateable.UpdateOrderChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Private m_UpdateOrder As Integer
        ''' <summary>
        ''' Starts False; nothing in this class checks it before Update runs, so honoring it is left
        ''' to callers or derived classes.
        ''' </summary>
        Private m_Enable As Boolean
        Private m_game As Game

#End Region

#Region "Properties"

        Public Property UpdateOrder As Integer Implements Foundation.Runtime.IUpdateable.UpdateOrder
            Get
                Return Me.m_UpdateOrder
            End Get
            Set(value As Integer)
                Me.m_UpdateOrder = value
                ' The changed events pass Nothing instead of an EventArgs instance, so subscribers
                ' must not dereference e.
                RaiseEvent UpdateOrderChanged(Me, Nothing)
            End Set
        End Property

        Public Property Enabled As Boolean Implements Foundation.Runtime.IUpdateable.Enabled
            Get
                Return Me.m_Enable
            End Get
            Set(value As Boolean)
                Me.m_Enable = value
                RaiseEvent EnabledChanged(Me, Nothing)
            End Set
        End Property

        Public ReadOnly Property Game As Game
            Get
                Return m_game
            End Get
        End Property

#End Region

#Region "Methods"

        Sub New(g As Game)
            m_game = g
        End Sub

        Public MustOverride Sub Update(gameTime As GameTime) Implements Foundation.Runtime.IUpdateable.Update

        ''' <summary>
        ''' Derived classes call this to publish input; the sender is passed through unchanged
        ''' rather than replaced by this handler.
        ''' </summary>
        Protected Sub OnDataArrived(sender As Object, e As InputEventArgs)
            RaiseEvent DataArraived(sender, e)
        End Sub

#End Region

    End Class
End Namespace
