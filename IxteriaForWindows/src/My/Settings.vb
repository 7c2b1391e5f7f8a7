' Holds one process-wide flag, which the shared constructor sets to False; startup code sets it
' from configuration and the error handler reads it.
Namespace My
    Friend Class Settings

        Private Shared _SendErrorMessageByMail As Boolean

        Shared Sub New()
            SendErrorMessageByMail = False
        End Sub

        Public Shared Property SendErrorMessageByMail As Boolean
            Get
                Return _SendErrorMessageByMail
            End Get
            Set(value As Boolean)
                _SendErrorMessageByMail = value
            End Set
        End Property

    End Class
End Namespace
