Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Namespace Ixteria.Common.Helper
Public Module ModuleIO
    ''' <summary>
    ''' Unzips the whole archive into targetDirectory, creating folders as needed and overwriting
    ''' files already there. Entry names are read in code page 936. An entry whose path would
    ''' leave targetDirectory is skipped. The stream is closed afterwards.
    ''' </summary>
    Public Sub ExtractFromStream(stream As Stream, targetDirectory As String)
        Using zipStream As New ZipInputStream(stream, StringCodec.FromCodePage(936))
            Dim entry As ZipEntry = zipStream.GetNextEntry()
            While entry IsNot Nothing
                Dim entryName As String = GetNomalizedPath(entry.Name)
                If entryName <> String.Empty AndAlso Not Path.IsPathRooted(entryName) AndAlso Not entryName.StartsWith("..") Then
                    Dim target As String = Path.Combine(targetDirectory, entryName)
                    If entry.IsFile Then
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        Using output As FileStream = File.Create(target)
                            zipStream.CopyTo(output)
                        End Using
                    Else
                        Directory.CreateDirectory(target)
                    End If
                End If
                entry = zipStream.GetNextEntry()
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Collapses "." and ".." segments and repeated separators without making the path absolute,
    ''' e.g. "a/./b\..//c" gives "a\c" (with the platform's separator). Leading ".." segments that
    ''' nothing cancels are kept.
    ''' </summary>
    Public Function GetNomalizedPath(path As String) As String
        Dim segments As New List(Of String)
        For Each segment As String In path.Split("/"c, "\"c)
            If segment = ".." AndAlso segments.Count > 0 AndAlso segments.Last <> ".." Then
                segments.RemoveAt(segments.Count - 1)
            ElseIf segment <> String.Empty AndAlso segment <> "." Then
                segments.Add(segment)
            End If
        Next
        Dim root As String = If(path.StartsWith("/") OrElse path.StartsWith("\"), IO.Path.DirectorySeparatorChar, "")
        Return root & String.Join(IO.Path.DirectorySeparatorChar, segments)
    End Function
End Module
End Namespace
