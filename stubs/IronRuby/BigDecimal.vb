' Stand-in for IronRuby's BigDecimal library class. Hosts name only the type, to load its assembly
' into the script runtime; no script of the project uses BigDecimal values.
Namespace IronRuby.StandardLibrary.BigDecimal

    Public NotInheritable Class BigDecimal
    End Class

End Namespace
