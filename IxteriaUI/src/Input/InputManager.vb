' A game component that updates each registered input handler every frame, then runs its own base
' update; handlers are added through the InputHandlers list.
Imports Ixteria.UI.Input
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input

Namespace Input
    Public Class InputManager : Inherits GameComponent

#Region "Fields"

        Private m_inputHandlers As New List(Of InputHandler)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Starts as Nothing until a caller assigns a dictionary.
        ''' </summary>
        Public Property KeyMap As Dictionary(Of Keys, Action(Of Keys))

        Public ReadOnly Property InputHandlers As List(Of InputHandler)
            Get
                Return m_inputHandlers
            End Get
        End Property

#End Region

#Region "Methods"
        Sub New(g As Game)
            MyBase.New(g)
        End Sub

        Public Overrides Sub Update(gameTime As GameTime)
            ' Handlers run in insertion order regardless of their UpdateOrder or Enabled values,
            ' and the list must not change during this loop.
            For Each handler In Me.InputHandlers
                handler.Update(gameTime)
            Next
            MyBase.Update(gameTime)
        End Sub

#End Region

    End Class
End Namespace
