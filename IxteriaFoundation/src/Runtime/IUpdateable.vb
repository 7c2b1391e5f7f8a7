Namespace Runtime
''' <summary>
''' Has the same members as XNA's IUpdateable, so Update receives the XNA GameTime directly.
''' </summary>
Public Interface IUpdateable
    Property Enabled As Boolean

    Property UpdateOrder As Integer

    Event EnabledChanged(sender As Object, e As EventArgs)

    Event UpdateOrderChanged(sender As Object, e As EventArgs)

    Sub Update(gameTime As Microsoft.Xna.Framework.GameTime)

End Interface
End Namespace
