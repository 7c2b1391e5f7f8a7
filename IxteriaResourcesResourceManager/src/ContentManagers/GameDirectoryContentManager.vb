Imports System.IO
Imports Ixteria.Foundation.IO

Namespace Global.Ixteria.Resources.ContentManagers
    ''' <summary>
    ''' Reads assets from a game directory. RootDirectory is relative to the storage root, so
    ''' "Images\Hero.xnb" opens RootDirectory\Images\Hero.xnb in the storage.
    ''' </summary>
    Public Class GameDirectoryContentManager
        Inherits BasicContentManager

        Public ReadOnly Property PhysicalStorage As GameDirectory

        Public Sub New(serviceProvider As IServiceProvider, rootDirectory As String, storage As GameDirectory)
            MyBase.New(serviceProvider, rootDirectory)
            Me.PhysicalStorage = storage
        End Sub

        Protected Overrides Function OpenStream(assetName As String) As Stream
            Return PhysicalStorage.OpenFile(Path.Combine(RootDirectory, assetName), Ixteria.Foundation.IO.FileMode.Open, FileAccess.Read)
        End Function

        Public Overrides Function Exists(assetName As String) As Boolean
            Return PhysicalStorage.FileExists(Path.Combine(RootDirectory, assetName))
        End Function
    End Class
End Namespace
