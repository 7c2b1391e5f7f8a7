''' <summary>
''' An empty class whose only member is a parameterless constructor with no body.
''' </summary>
Public Class ClassEmail

    Public Sub New()
    End Sub

End Class
