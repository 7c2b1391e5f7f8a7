' Tracer's default log is named from the GuidAttribute of the loaded .exe (GetApplicationPackageID).
' xunit runs the tests in an AppDomain of their own, where this test assembly is that .exe.
<Assembly: System.Runtime.InteropServices.Guid("6f3c1a52-0d4e-4b8a-9d6e-2a1f5c7e9b31")>

Module EntryAssembly
    Sub Main()
    End Sub
End Module
