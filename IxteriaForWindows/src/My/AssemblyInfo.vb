Imports System.Runtime.InteropServices

' The program's identity: Tracer names its default log after this GUID
' (ModuleHelper.GetApplicationPackageID reads it from the loaded .exe).
<Assembly: ComVisible(False)>
<Assembly: Guid("c123d5d5-4998-4efd-a0be-764e2c8970af")>
