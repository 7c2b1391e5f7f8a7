' Tracer's default log is named from the GuidAttribute of the loaded .exe (GetApplicationPackageID).
' xunit runs the tests in an AppDomain of their own, where this test assembly is that .exe.
<Assembly: System.Runtime.InteropServices.Guid("3b9d7e41-5c2a-4f6e-8a1d-7e4c2b9f0a63")>

Module EntryAssembly
    Sub Main()
    End Sub
End Module
