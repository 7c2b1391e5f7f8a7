' Process-wide shared state: the debug helper, which Main creates, and the per-user isolated
' store.
Imports System.IO.IsolatedStorage
Module Common
    Public Debuger As DebugAssistant.LibDebug
    Public fileStorage As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForAssembly()
End Module
