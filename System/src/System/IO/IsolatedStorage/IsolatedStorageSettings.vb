Namespace System.IO.IsolatedStorage
    ''' <summary>
    ''' The application's key/value settings. The framework has no such type (it came with
    ''' Silverlight), so this one keeps the settings in memory for the process's lifetime;
    ''' creating it never throws.
    ''' </summary>
    Public NotInheritable Class IsolatedStorageSettings
        Inherits Dictionary(Of String, Object)

        Public Shared ReadOnly Property ApplicationSettings As New IsolatedStorageSettings
    End Class
End Namespace
