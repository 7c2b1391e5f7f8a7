' Keeps named, timestamped text logs in isolated storage, with one Tracer per name in a shared
' concurrent registry. The shared constructor registers a "Default" tracer before any other use.
' Add creates or reuses a tracer, and the constructor reloads any earlier XML log from storage.
' TraceMessage appends an entry, and with AutoFlush on, Flush rewrites the whole list as XML to
' its file. Dispose flushes, writes an extra copy next to the program and then releases the list.
Imports System.IO.IsolatedStorage
Imports Ixteria.Foundation.Runtime.Serialization
Imports Ixteria.Common.Helper
Imports Ixteria.Common.Helper.ModuleHelper
Imports System.Collections.Concurrent

Namespace Diagnostics
Public NotInheritable Class Tracer
    Implements IDisposable

    ''' <summary>
    ''' Each entry pairs the local time of TraceMessage with its formatted text, and this list is
    ''' what gets serialized.
    ''' </summary>
    Private _Log As List(Of MutableTuple(Of DateTime, String))
    Public Property Log() As List(Of MutableTuple(Of DateTime, String))
        Get
            Return _Log
        End Get
        Set(ByVal value As List(Of MutableTuple(Of DateTime, String)))
            _Log = value
        End Set
    End Property

    Private _LogFileName As String
    Public Property LogFileName() As String
        Get
            Return _LogFileName
        End Get
        Set(ByVal value As String)
            _LogFileName = value
        End Set
    End Property

    Private _AutoFlush As Boolean
    Public Property AutoFlush() As Boolean
        Get
            Return _AutoFlush
        End Get
        Set(ByVal value As Boolean)
            _AutoFlush = value
        End Set
    End Property

    ''' <summary>
    ''' Registry keyed by tracer name; Add and Remove go through it, so callers share one tracer per
    ''' name.
    ''' </summary>
    Private Shared _Logs As ConcurrentDictionary(Of String, Tracer)
    Public Shared Property Logs() As ConcurrentDictionary(Of String, Tracer)
        Get
            Return _Logs
        End Get
        Set(ByVal value As ConcurrentDictionary(Of String, Tracer))
            _Logs = value
        End Set
    End Property

    Public Shared ReadOnly Property [Default] As Tracer
        Get
            ' The lookup throws once "Default" has been removed, and the catch turns that into
            ' Nothing.
            Try
                Return Tracer.Logs("Default")
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Shared Sub New()
        Logs = New ConcurrentDictionary(Of String, Tracer)
        ' The file name already ends in ".log.xml", so the constructor's suffix check leaves it
        ' unchanged.
        Tracer.Add("Default", ModuleHelper.GetApplicationPackageID & ".log.xml")
    End Sub

    Private Sub New(fn As String)
        With Me
            Log = New List(Of MutableTuple(Of DateTime, String))
            .AutoFlush = True
            ' Just add ".log.xml" to the name.
            If fn.EndsWith(".log.xml") = False Then
                fn &= ".log.xml"
            End If
            .LogFileName = fn

            ' A stored log is loaded so new entries add to it. A file that fails to open or
            ' deserialize is deleted, and the tracer starts with an empty list.
            If FileStorage.FileExists(.LogFileName) Then
                Try
                    Using filestream As IsolatedStorageFileStream = FileStorage.OpenFile(.LogFileName, IO.FileMode.Open)
                        .Log = Serializer.XmlSerializer.Deserialize(Of List(Of MutableTuple(Of DateTime, String)))(filestream)
                        filestream.Dispose()
                    End Using
                Catch ex As Exception
                    FileStorage.DeleteFile(.LogFileName)
                End Try

            End If
        End With
    End Sub

    ''' <summary>
    ''' An empty fn falls back to the name; for a name already registered, the existing tracer is
    ''' returned and fn is ignored.
    ''' </summary>
    Public Shared Function Add(name As String, Optional fn As String = "") As Tracer
        If fn = "" Then
            fn = name
        End If
        ' Under contention GetOrAdd may run the factory more than once, but only one tracer is
        ' stored and returned.
        Return Logs.GetOrAdd(name, Function() New Tracer(fn))
    End Function

    ''' <summary>
    ''' For a missing name this returns False and result is Nothing.
    ''' </summary>
    Public Shared Function Remove(name As String, Optional ByRef result As Tracer = Nothing) As Boolean
        Return Logs.TryRemove(name, result)
    End Function

    Public Shared Sub RemoveAsync(name As String, callback As Action(Of Tracer))
        ' Polls Remove until a tracer under that name exists and has been taken out; until then
        ' the worker keeps looping.
        Dim removeWhenPresent As Func(Of Tracer) =
                    Function()
                        Dim result As Tracer = Nothing
                        Do While True
                            If Tracer.Remove(name, result) AndAlso (result IsNot Nothing) Then
                                Exit Do
                            End If
                        Loop
                        Return result
                    End Function
        ' Removal and callback both run through BeginInvoke; the callback receives the removed
        ' tracer, and its completion handler gets the delegate back from AsyncState to call
        ' EndInvoke.
        removeWhenPresent.BeginInvoke(Sub(removeResult)
                                     Dim result = removeWhenPresent.EndInvoke(removeResult)
                                     callback.BeginInvoke(result, Sub(callbackResult)
                                                                      Dim invokedCallback = CType(callbackResult.AsyncState, Action(Of Tracer))
                                                                      invokedCallback.EndInvoke(callbackResult)
                                                                  End Sub, callback)
                                 End Sub, removeWhenPresent)
    End Sub

    ''' <summary>
    ''' Explicit arguments take precedence over the caller details read from the stack frame; each
    ''' entry holds message, function, source and line, trimmed at both ends.
    ''' </summary>
    Public Sub TraceMessage(message As String, Optional ByVal memberName As String = Nothing, Optional ByVal sourcefilePath As String = Nothing, Optional ByVal sourceLineNumber As Integer? = Nothing)
        Dim sb As New System.Text.StringBuilder
        Dim stackinfo = ModuleHelper.GetCallerInformation(New StackFrame(), 0)
        With stackinfo
            sb.AppendLine("Message: " & message)
            sb.AppendLine("Function: " & (If(memberName, stackinfo.Item2)))
            sb.AppendLine("Source: " & (If(sourcefilePath, stackinfo.Item1)))
            sb.AppendLine("Line: " & (If(sourceLineNumber, stackinfo.Item3)))
        End With
        Log.Add(New MutableTuple(Of DateTime, String)(DateTime.Now, sb.ToString().Trim()))
        ' With AutoFlush on, every message rewrites the entire file.
        If AutoFlush Then Flush()
    End Sub

    Public Sub Flush()

        Dim path As String = System.IO.Path.GetDirectoryName(Me.LogFileName)
        ' The directory is created first so OpenFile can create the file inside it.
        If FileStorage.DirectoryExists(path) = False Then FileStorage.CreateDirectory(path)
        Dim bytes As Byte()
        ' FileMode.Create truncates an existing file, so the XML always holds the complete current
        ' list.
        Using fs = FileStorage.OpenFile(Me.LogFileName, IO.FileMode.Create)
            Using ms = Serializer.XmlSerializer.Serialize(Me.Log)
                bytes = ms.ToArray
            End Using
            fs.Write(bytes, 0, bytes.Length)
            fs.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the same XML that Flush writes, without touching storage.
    ''' </summary>
    Public Function GetData() As Byte()
        Dim result As Byte()
        Using ms = Serializer.XmlSerializer.Serialize(Me.Log)
            result = ms.ToArray
        End Using
        Return result
    End Function

    Private disposedValue As Boolean

    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.Flush()
            End If

            ' A second copy goes to the directory of the program path, the first command-line
            ' argument, named from Date.Now.ToBinary plus ".xml", so each disposal writes a new
            ' file.
            Dim data() As Byte = Me.GetData()
            Dim exePath As String = Environment.GetCommandLineArgs()(0)
            Dim dirPath As String = System.IO.Path.GetDirectoryName(exePath)
            Dim path As String = System.IO.Path.Combine(dirPath, Date.Now.ToBinary.ToString + ".xml")
            System.IO.File.WriteAllBytes(path, data)
            Me.Log = Nothing
        End If
        ' The flag makes every Dispose call after the first do nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

End Namespace
