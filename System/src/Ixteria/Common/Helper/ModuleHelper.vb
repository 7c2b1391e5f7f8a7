Imports System.Drawing
Imports System.Windows.Forms
Imports System.Reflection
Imports System.IO.IsolatedStorage
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Namespace Ixteria.Common.Helper


Public Module ModuleHelper
    Public FileStorage As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForAssembly
    Public AppSettings As IsolatedStorageSettings = IsolatedStorageSettings.ApplicationSettings

    ''' <summary>
    ''' Return TruePart if condition is True else return FalsePart
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IIf(Of T)(ByVal condition As Boolean, ByVal TruePart As T, ByVal FalsePart As T) As T
        If condition Then
            Return TruePart
        Else
            Return FalsePart
        End If
    End Function

    ''' <summary>
    ''' Change window icon with Windows Message Code.
    ''' </summary>
    ''' <param name="hwnd"></param>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangeWindowIcon(ByVal hwnd As IntPtr, ByVal path As String) As Boolean
        Try
            Dim bitmap As Bitmap
            Dim resource As Image = Image.FromFile(path)
            bitmap = New Bitmap(resource)
            ' &H80 is WM_SETICON. The big icon (wParam 1) is sent first, then the small one
            ' (wParam 0), so both the title bar and the task switcher change.
            SendMessage(hwnd, &H80, 1, bitmap.GetHicon())
            SendMessage(hwnd, &H80, 0, bitmap.GetHicon())
            ' Image.FromFile keeps the file locked until the image is disposed. The Bitmap copy
            ' made above lets the source be released here.
            resource.Dispose()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function ChangeWindowIcon(ByVal hwnd As IntPtr, ByVal data() As Byte) As Boolean
        Try
            Using stream As New System.IO.MemoryStream(data)
                Dim bitmap As Bitmap
                Dim resource As Image = Image.FromStream(stream)
                ' Image.FromStream needs its stream open for the image's lifetime, so the copy
                ' must be taken before the Using block closes the stream.
                bitmap = New Bitmap(resource)
                SendMessage(hwnd, &H80, 1, bitmap.GetHicon())
                SendMessage(hwnd, &H80, 0, bitmap.GetHicon())
                resource.Dispose()
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function ChangeWindowIcon(ByVal hwnd As IntPtr, ByVal bmp As Bitmap) As Boolean
        Try
            SendMessage(hwnd, &H80, 1, bmp.GetHicon())
            SendMessage(hwnd, &H80, 0, bmp.GetHicon())
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Handles WM_SETICON (&amp;H80) for the WinForms window behind hWnd: the icon lParam becomes its
    ''' icon. Other messages and other windows are left alone.
    ''' </summary>
    Private Sub SendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As IntPtr)
        Dim form As Form = TryCast(Control.FromHandle(hWnd), Form)
        If msg = &H80 AndAlso form IsNot Nothing Then form.Icon = Icon.FromHandle(lParam)
    End Sub

    ''' <summary>
    ''' Get commandlines.
    ''' </summary>
    ''' <param name="args">Replace argument to vb command arguments.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' under Net Deploy support.
    ''' </remarks>
    Public Function GetCommandLineArgs(args() As String) As List(Of String)
        Dim newargs As New List(Of String)
        Try
            Dim ConsoleApp As New ApplicationServices.ConsoleApplicationBase()
            If ConsoleApp.IsNetworkDeployed Then
                ' When network deployed, arguments come from ActivationData instead of the passed
                ' array.
                args = AppDomain.CurrentDomain.SetupInformation.ActivationArguments.ActivationData
                If args IsNot Nothing AndAlso args.Length > 0 Then
                    Dim arg0 As Uri = New Uri(args(0))
                    newargs.Add(arg0.LocalPath)
                End If
            Else
                If args IsNot Nothing Then
                    For Each arg As String In args
                        newargs.Add(arg)
                    Next
                    Return newargs
                End If
            End If
        Catch ex As Exception

        End Try
        ' Any failure, or a null args when not deployed, yields an empty list rather than an
        ' exception.
        Return newargs
    End Function

    ''' <summary>
    ''' Get current package identify.
    ''' </summary>
    ''' <returns>GUID</returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function GetApplicationPackageID() As String
        ' First throws if no loaded assembly has a location ending in ".exe".
        Return My.Application.Info.LoadedAssemblies.First(Function(item) item.Location.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)).GetGUID.ToString()
    End Function

    ''' <summary>
    ''' Get the information for the method which you supply.
    ''' </summary>
    ''' <param name="stackFrame">e.g. New System.Diagnostics.StackTrace.GetFrame(1)</param>
    ''' <param name="index">0 =current , 1=last call method,2= last last call method</param>
    ''' <returns>FileName,MethodName,LineNumber, ColumnNumber</returns>
    ''' <remarks></remarks>
    Public Function GetCallerInformation(ByVal stackFrame As System.Diagnostics.StackFrame, Optional ByVal index As Integer = 0) As Tuple(Of String, String, Integer, Integer)
        Dim stack As New System.Diagnostics.StackTrace(stackFrame)
        ' index counts from the given frame, which is found by its method on the calling thread's
        ' stack: a trace of one frame holds no callers. Without debug symbols the file name is
        ' Nothing and the line and column are 0.
        Dim frame As System.Diagnostics.StackFrame = stack.GetFrame(0)
        If index > 0 Then
            Dim frames = New System.Diagnostics.StackTrace(stackFrame.GetFileName IsNot Nothing).GetFrames
            frame = frames(Array.FindIndex(frames, Function(f) f.GetMethod.Equals(stackFrame.GetMethod)) + index)
        End If
        Return New Tuple(Of String, String, Integer, Integer)(frame.GetFileName, frame.GetMethod.Name, frame.GetFileLineNumber, frame.GetFileColumnNumber)
    End Function

    ''' <summary>
    ''' Hand handler on special event
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="Me"></param>
    ''' <param name="eventName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasHandler(Of T)([Me] As T, eventName As String) As Boolean
        ' GetField finds only fields on the runtime type, not private fields of base classes, so
        ' eventName must name a field declared there.
        Dim info = [Me].GetType().GetField(eventName, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        Dim eventDelegate As System.Delegate = CType(info.GetValue([Me]), System.Delegate)
        Return eventDelegate IsNot Nothing
    End Function


    Public Function GetObjectEventList(Of T)([Me] As T, eventName As String) As List(Of [Delegate])
        Dim delegates As New List(Of System.Delegate)
        Dim field As System.Reflection.FieldInfo = [Me].GetType.GetField(eventName, BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim fieldValue As Object = field.GetValue([Me])

        ' Any other value, including Nothing, leaves the list empty.
        If TypeOf (fieldValue) Is System.Array Then
            Dim handlers As System.Array = CType(fieldValue, System.Array)
            delegates.AddRange(CType(handlers, IEnumerable(Of System.Delegate)))
        ElseIf TypeOf (fieldValue) Is System.Delegate Then
            delegates.Add(CType(fieldValue, [Delegate]))
        End If

        Return delegates

    End Function

    ''' <summary> 
    ''' Retrieves the currently executing thread's ID. 
    ''' </summary> 
    ''' <returns>The current thread's ID value.</returns> 
    Public Function GetCurrentThreadId() As Integer
        ' This is the managed id, which differs from the Win32 thread id.
        Return System.Threading.Thread.CurrentThread.ManagedThreadId
    End Function

    ''' <summary>
    ''' Return True if value has flag.
    ''' </summary>
    ''' <param name="value">ex. 7</param>
    ''' <param name="flag">ex. 4</param>
    ''' <returns>True</returns>
    ''' <remarks></remarks>
    Public Function CheckFlag(ByVal value As UInt32, ByVal flag As UInt32) As Boolean
        ' True when any bit of flag is set, not all. 7 And 4 = 4 gives True, and 6 And 5 = 4 also
        ' gives True.
        Return If(value And flag, True, False)
    End Function

    ''' <summary>
    ''' Walks the tree depth first. Each element is processed, then its attributes, then its
    ''' children. Text and comment nodes are skipped, and recursion depth equals nesting depth.
    ''' </summary>
    Public Sub ParseXContainer(Of T As XContainer)(ByVal x As T, ByVal elementProcessor As Action(Of XElement), ByVal attribProcessor As Action(Of XElement, XAttribute))
        For Each current As XElement In x.Elements
            elementProcessor(current)
            If current.HasAttributes Then
                For Each attrib As XAttribute In current.Attributes
                    attribProcessor(current, attrib)
                Next
            End If
            If current.HasElements Then
                ParseXContainer(current, elementProcessor, attribProcessor)
            End If
        Next
    End Sub

End Module
End Namespace
