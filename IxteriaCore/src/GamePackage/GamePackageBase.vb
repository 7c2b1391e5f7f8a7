Imports System.IO
Imports System.IO.IsolatedStorage
Imports Ixteria.Foundation.IO
Imports Ixteria.Common.Helper.ModuleIO

Namespace GamePackage

    ''' <summary>
    ''' Base for game packages that are unpacked from a zip into the GameContentRoot folder of
    ''' PhysicalStorage and then configured from that folder. Each constructor leaves the object
    ''' loaded, so a subclass's ExtractFromStream and AnalyzeConfigurationFile run during
    ''' construction.
    ''' </summary>
    Public MustInherit Class GamePackageBase
        Implements IDisposable

#Region "Properties"
        Public Property Name As String
        Public Property Author As String
        ''' <summary>
        ''' This value stays unless AnalyzeConfigurationFile sets it from the package configuration.
        ''' </summary>
        Public Property Fps As Integer = 333333
        Public Property GPUAccelerationEnabled As Boolean = False

        Public Property Image As System.Drawing.Bitmap

        Public Property IsFullScreen As Boolean
        Public Property WindowHeight As Integer
        Public Property WindowWidth As Integer
        Public Property MouseSensitive As Integer

        Public Property PhysicalStorage As GameDirectory
        ''' <summary>
        ''' Folder name inside PhysicalStorage that holds the unpacked package. It is the package
        ''' file name without its extension, or the game name given with a stream.
        ''' </summary>
        Public Property GameContentRoot As String

#End Region

#Region "Constructors"
        Public Sub New(gamePackageFileName As String)
            ' Uses a new IsolatedFileStorageGameDirectory as the storage when none is given.
            Me.New(gamePackageFileName, New IsolatedFileStorageGameDirectory(String.Empty))

        End Sub

        Public Sub New(gamePackageFileName As String, physicalStorage As GameDirectory)
            Me.PhysicalStorage = physicalStorage
            Dim gamePackageList = PhysicalStorage.GetFiles()
            ' The match ignores case, compares names without extensions, and requires the stored
            ' file to end in ".zip". For example, "Demo.ZIP" in storage matches "demo" or
            ' "demo.dat".
            If gamePackageList.LongCount(Function(item) (Path.GetFileNameWithoutExtension(item).ToLower() = Path.GetFileNameWithoutExtension(gamePackageFileName).ToLower() And Path.GetExtension(item).ToLower() = ".zip")) > 0 Then
                'File exist
                GameContentRoot = Path.GetFileNameWithoutExtension(gamePackageFileName)
                ' A folder that already exists is used as it is, with no new extraction. Otherwise
                ' the package is extracted and the loop checks again, so the configuration is read
                ' only from a folder that exists.
                While (True)
                    If PhysicalStorage.DirectoryExists(GameContentRoot) Then
                        AnalyzeConfigurationFile()
                        Exit While
                    ElseIf Not ExtractGamePackage(gamePackageFileName) Then
                        Throw New IOException(String.Format("Game package {0} could not be extracted.", gamePackageFileName))
                    End If
                End While
            Else
                Throw New FileNotFoundException(String.Format("File {0} not found in the IsolatedStorage.", gamePackageFileName))
            End If
        End Sub

        ''' <summary>
        ''' The stream is always unpacked, replacing any existing folder of that name, before the
        ''' configuration is read.
        ''' </summary>
        Public Sub New(gameName As String, packageStream As Stream, Optional physicalStorage As GameDirectory = Nothing)
            Me.PhysicalStorage = If(physicalStorage Is Nothing, New IsolatedFileStorageGameDirectory(String.Empty), physicalStorage)
            Me.GameContentRoot = gameName
            ExtractFromStream(packageStream)
            AnalyzeConfigurationFile()
        End Sub

#End Region

#Region "Methods"
        ''' <summary>
        ''' Called after extraction. It reads settings from files under GameContentRoot into the
        ''' properties.
        ''' </summary>
        Public MustOverride Sub AnalyzeConfigurationFile()
        ''' <summary>
        ''' Must unpack the stream into GameContentRoot so that the folder exists for
        ''' AnalyzeConfigurationFile.
        ''' </summary>
        Public MustOverride Function ExtractFromStream(packageStream As Stream) As Boolean

        ''' <summary>
        ''' packageFileName is opened relative to the storage root, not the content root. It returns
        ''' whatever ExtractFromStream returns, and any exception is turned into an IOException
        ''' after cleanup.
        ''' </summary>
        Public Function ExtractGamePackage(packageFileName As String) As Boolean

            Try
                Using packageStream As Stream = PhysicalStorage.OpenFile(packageFileName,
                                                                         Foundation.IO.FileMode.OpenOrCreate,
                                                                         FileAccess.ReadWrite)
                    Return ExtractFromStream(packageStream)
                End Using
            Catch ex As Exception
                ' What was extracted before the failure is removed, so a later open extracts again
                ' instead of reading a half package, and the cause goes on with the error.
                If PhysicalStorage.DirectoryExists(GameContentRoot) Then PhysicalStorage.DeleteDirectory(GameContentRoot, True)
                Throw New IOException(String.Format("Game package {0} could not be extracted.", packageFileName), ex)
            End Try
        End Function

        Public Overrides Function ToString() As String
            ' Name is Nothing until the configuration supplies one.
            Return Me.Name
        End Function

#End Region

#Region "IDisposable Members"

        ''' <summary>
        ''' A Bitmap built from a stream needs that stream to stay open for the bitmap's lifetime,
        ''' so the stream is kept here and closed only on dispose.
        ''' </summary>
        Protected m_imageStream As Stream
        Private disposedValue As Boolean

        ''' <summary>
        ''' Closes and clears the image stream on the first call only. Later calls only set the flag
        ''' again.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If Me.m_imageStream IsNot Nothing Then
                    Me.m_imageStream.Close()
                    Me.m_imageStream.Dispose()
                    Me.m_imageStream = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#End Region

    End Class

End Namespace
