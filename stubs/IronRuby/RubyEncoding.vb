' Stand-in for IronRuby.Builtins.RubyEncoding: the value of the "DefaultEncoding" engine option,
' which RubyContext hands to the DLR as the encoding of script files.
Namespace IronRuby.Builtins

    Public NotInheritable Class RubyEncoding

        Public Shared ReadOnly UTF8 As New RubyEncoding(New System.Text.UTF8Encoding(False))

        Public ReadOnly Property Encoding As System.Text.Encoding

        Private Sub New(encoding As System.Text.Encoding)
            Me.Encoding = encoding
        End Sub

    End Class

End Namespace
