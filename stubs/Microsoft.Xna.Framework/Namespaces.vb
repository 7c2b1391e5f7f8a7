' Stand-in for the XNA Framework 4: the GamerServices and Storage namespaces, which the project only
' imports. Each holds one type so that the namespace exists.
Namespace Microsoft.Xna.Framework.GamerServices

    Public NotInheritable Class Guide
        Private Sub New()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Xna.Framework.Storage

    Public NotInheritable Class StorageContainer
        Private Sub New()
        End Sub
    End Class

End Namespace
