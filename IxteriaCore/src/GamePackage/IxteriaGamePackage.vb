#Region "Imports"

Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Linq
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports Ixteria.Foundation.IO
Imports Ixteria.Common.Helper.ModuleIO

#End Region

Namespace GamePackage

    ''' <summary>
    ''' Reads packages with SharpZipLib and takes its settings from Configuration.xml in the content
    ''' root.
    ''' </summary>
    Public Class IxteriaGamePackage
        Inherits GamePackageBase


        ''' <summary>
        ''' Each constructor forwards to the matching base constructor, which extracts and reads the
        ''' configuration before returning.
        ''' </summary>
        Public Sub New(gamePackageFileName As String)
            MyBase.New(gamePackageFileName)
        End Sub

        Public Sub New(gamePackageFileName As String, physicalStorage As GameDirectory)
            MyBase.New(gamePackageFileName, physicalStorage)
        End Sub

        Public Sub New(gameName As String, packageStream As Stream, Optional physicalStorage As GameDirectory = Nothing)
            MyBase.New(gameName, packageStream, physicalStorage)
        End Sub

        ''' <summary>
        ''' Does nothing if the content folder is missing, so the properties keep their defaults.
        ''' </summary>
        Public Overrides Sub AnalyzeConfigurationFile()

            If Me.PhysicalStorage.DirectoryExists(Me.GameContentRoot) Then
                Using configStream As Stream = PhysicalStorage.OpenFile(Path.Combine(GameContentRoot,
                                                                            "Configuration.xml"),
                                                                            Foundation.IO.FileMode.OpenOrCreate,
                                                                            FileAccess.ReadWrite)

                    ' With DTDs ignored and no resolver, external entities and DTD references are
                    ' not fetched while the configuration is parsed.
                    Dim readerSettings As New XmlReaderSettings()
                    readerSettings.DtdProcessing = DtdProcessing.Ignore
                    readerSettings.XmlResolver = Nothing
                    Dim configElement As XElement
                    Using configReader As XmlReader = XmlReader.Create(configStream, readerSettings)
                        configElement = XElement.Load(configReader)
                    End Using
                    ' Only direct children of the root element are read. Unknown names are
                    ' ignored, and a repeated name overwrites the earlier value.
                    For Each child In configElement.Elements

                        Select Case child.Name
                            Case "Name"
                                Me.Name = child.Value
                            Case "Author"
                                Me.Author = child.Value
                            Case "WindowHeight"
                                ' The string is converted to Integer implicitly. For example,
                                ' "720" gives 720, while a value that is not a number throws and
                                ' the package fails to load.
                                Me.WindowHeight = child.Value
                            Case "WindowWidth"
                                Me.WindowWidth = child.Value
                            Case "Fps"
                                Me.Fps = child.Value
                            Case "Image"
                                ' The image path is relative to the content root. The stream is
                                ' left open in m_imageStream because the Bitmap depends on it.
                                Me.m_imageStream = Me.PhysicalStorage.OpenFile(Path.Combine(GameContentRoot, child.Value), Foundation.IO.FileMode.OpenOrCreate, FileAccess.ReadWrite)
                                Me.Image = New Drawing.Bitmap(Me.m_imageStream)
                            Case "MouseSensitive"
                                Me.MouseSensitive = child.Value
                            Case "IsFullScreen"
                                ' Accepts "true" or "false" in any case. Any other text leaves the
                                ' property False.
                                If Not Boolean.TryParse(child.Value, Me.IsFullScreen) Then
                                    Me.IsFullScreen = False
                                End If
                            Case "GPUAccelerationEnabled"
                                If Not Boolean.TryParse(child.Value, Me.GPUAccelerationEnabled) Then
                                    Me.GPUAccelerationEnabled = False
                                End If
                        End Select

                    Next
                    configStream.Close()
                End Using
            End If
        End Sub

        Public Overrides Function ExtractFromStream(packageStream As Stream) As Boolean

            Try
                ' Removing an old folder first keeps files from an earlier package from mixing
                ' with the new contents.
                If Me.PhysicalStorage.DirectoryExists(Me.GameContentRoot) Then
                    Me.PhysicalStorage.DeleteDirectory(Me.GameContentRoot, True)
                End If

                Me.PhysicalStorage.CreateDirectory(GameContentRoot)

                ' This sets the code page SharpZipLib uses for entry names. It is a shared
                ' setting, so it also affects other zip use in the process.
                ZipStrings.CodePage = 936

                Using zipStream As Zip.ZipInputStream = New Zip.ZipInputStream(packageStream)
                    ' Reads from zipStream return only the data of the current entry, and each
                    ' GetNextEntry call moves to the next one.
                    Using entryReader As New BinaryReader(zipStream)

                        Dim currentEntry As ZipEntry = Nothing
                        ' The lambda lets the loop fetch the next entry and test it for Nothing in
                        ' one condition, and the loop ends after the last entry.
                        While (Function() As Boolean
                                   currentEntry = zipStream.GetNextEntry()
                                   Return currentEntry IsNot Nothing
                               End Function).Invoke()

                            Dim entryFileName As String = currentEntry.Name

                            If entryFileName = String.Empty Then
                                Continue While
                            End If

                            ' Entries whose path would land outside the content root are skipped.
                            If Not IsWithinContentRoot(entryFileName) Then
                                Continue While
                            End If

                            ' For example, root "Demo" with entry "maps/level1.xml" becomes
                            ' "Demo\maps\level1.xml".
                            entryFileName = GetNomalizedPath(Path.Combine(Me.GameContentRoot, entryFileName)).Replace("/", "\")

                            ' Entries that are not files, or cannot be decompressed, only get a
                            ' directory created at their path.
                            If Not currentEntry.IsFile Or Not currentEntry.IsCompressionMethodSupported() Or Not currentEntry.CanDecompress Then
                                PhysicalStorage.CreateDirectory(entryFileName)
                                Continue While
                            End If

                            ' A zip need not hold entries for its folders, so the file's folder is made first.
                            PhysicalStorage.CreateDirectory(entryFileName.Remove(entryFileName.LastIndexOf("\"c)))
                            ' The root was deleted and recreated at the start, so each file is
                            ' written into a fresh tree.
                            Using outputStream As Stream = Me.PhysicalStorage.OpenFile(entryFileName, Foundation.IO.FileMode.CreateNew, FileAccess.ReadWrite)
                                Using writer As BinaryWriter = New BinaryWriter(outputStream)
                                    Dim bytesRead As Integer
                                    ' In VB the array bound is the upper index, so this buffer
                                    ' holds 2049 bytes.
                                    Dim buffer(2048) As Byte
                                    While (True)
                                        ' Read returns 0 at the end of the current entry, which
                                        ' ends this file.
                                        bytesRead = entryReader.Read(buffer, 0, buffer.Length)
                                        If (bytesRead <= 0) Then
                                            Exit While
                                        End If
                                        writer.Write(buffer, 0, bytesRead)
                                    End While
                                    writer.Close()
                                End Using
                                outputStream.Close()
                            End Using

                        End While
                        entryReader.Close()
                    End Using
                    zipStream.Close()
                End Using

                Return True

            Catch ex As Exception
                ' The exception reaches ExtractGamePackage, which deletes the partly filled
                ' content root.
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Rejects rooted names and names with a colon, then walks the segments while tracking
        ''' depth below the root. For example, "a/../b" goes 1, 0, 1 and passes, while "a/../../x"
        ''' reaches -1 and fails. "." and empty segments do not change the depth.
        ''' </summary>
        Private Shared Function IsWithinContentRoot(entryName As String) As Boolean
            If Path.IsPathRooted(entryName) OrElse entryName.Contains(":") Then
                Return False
            End If
            Dim depth As Integer = 0
            For Each segment As String In entryName.Split("/"c, "\"c)
                If segment = ".." Then
                    depth -= 1
                    If depth < 0 Then
                        Return False
                    End If
                ElseIf segment <> String.Empty AndAlso segment <> "." Then
                    depth += 1
                End If
            Next
            Return True
        End Function
    End Class

End Namespace
