' Wraps one Ruby or Python script for the DLR hosting API. The constructor picks the language from
' the file extension and binds a per-language engine. Setting Script compiles the text, and
' Execute runs the compiled code after pushing parameters into the runtime globals. Every Execute
' first merges its arguments into Parameters, so values persist across calls. The expression
' overload appends an expression to the script and caches each combined compilation by its text.
' Compilation errors reach OnCompilationError through CompilationErrorListener, while execution
' exceptions go to LastError and OnRuntimeError.
Imports IronRuby
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Hosting

Public Class ScriptTask
    ''' <summary>
    ''' Raised by both Execute overloads in place of throwing, including for their own argument
    ''' checks.
    ''' </summary>
    Public Event OnRuntimeError(sender As Object, e As RuntimeErrorEventArgs)
    Public Event OnCompilationError(sender As Object, e As CompilationErrorEventArgs)
    Public Property Name As String
    Public Property CommitTime As Date
    Public Property ScriptType As String
    Public Property Result As Object
        Get
            Return Me._Result
        End Get
        Set(value As Object)
            Me._Result = value
        End Set
    End Property
    Public Property LastError As Exception
    ''' <summary>
    ''' MergeArgs writes every Execute argument here, and all entries become globals on each run, so
    ''' a value passed once stays set for later runs.
    ''' </summary>
    Public Property Parameters As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
    ''' <summary>
    ''' Reading a missing key inserts it with Nothing. For example, task("speed") on an empty task
    ''' returns Nothing and adds speed, which then becomes a global on the next Execute.
    ''' </summary>
    Default Public Property Parameter(key As String) As Object
        Get
            If Me.Parameters.ContainsKey(key) Then Return Me.Parameters(key)
            Me.Parameters.Add(key, Nothing)
            Return Nothing
        End Get
        Set(value As Object)
            If Me.Parameters.ContainsKey(key) Then
                Me.Parameters(key) = value
            Else
                Me.Parameters.Add(key, value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The engine of the task's language. Each language's engine is shared by all its tasks: the
    ''' first task of that language creates it, and every later one reuses it.
    ''' </summary>
    Private Property Engine As ScriptEngine
    ''' <summary>
    ''' Each is created on first use by the constructor and kept afterwards, so options and loaded
    ''' assemblies are shared by every task of that language.
    ''' </summary>
    Private Shared RubyEngine, PythonEngine As ScriptEngine
    ''' <summary>
    ''' Holds whatever either Execute overload compiled last; after the expression overload, it is
    ''' the combined script and expression.
    ''' </summary>
    Public Property CompiledCode As CompiledCode
    Private Property ScriptSource As ScriptSource
    Private m_script As String = ""
    Public Property Script As String
        Get
            Return m_script
        End Get
        Set(value As String)
            m_script = value
            ' Empty text is stored but never compiled; the plain Execute then returns False.
            If m_script = "" Then Return
            ' Compiles only when no source exists yet; later assignments just store the text, and
            ' the plain Execute recompiles once it sees the text has changed.
            If IsNothing(ScriptSource) Then
                ScriptSource = Engine.CreateScriptSourceFromString(Script)
                ' Errors found while compiling go to OnCompilationFailed through the listener.
                CompiledCode = ScriptSource.Compile(New CompilationErrorListener(Me, AddressOf OnCompilationFailed))
            End If
        End Set
    End Property
    Public Sub New(fileName As String, Optional script As String = "")
        ' The check ignores case, so "Intro.RB" selects Ruby; any other extension throws before
        ' Name or Script is set.
        If fileName.ToLower.EndsWith(".rb") Then
            Me.ScriptType = "Ruby"
            ' Only the first Ruby task applies these options, since every later Ruby task reuses
            ' this engine.
            If IsNothing(RubyEngine) Then
                RubyEngine = Ruby.CreateEngine(
                    Sub(lopt As LanguageSetup)
                        lopt.Options("DefaultEncoding") = Builtins.RubyEncoding.UTF8
                        lopt.Options("EnableTracing") = True
                        lopt.Options("DebugVariable") = True
                        Dim args = New System.Runtime.CompilerServices.ReadOnlyCollectionBuilder(Of String)
                        args.Add("ExceptionDetail")
                        args.Add("ShowClrExceptions")
                        lopt.Options("Arguments") = args.ToReadOnlyCollection
                    End Sub)
            End If
            Engine = RubyEngine
            ' Runs for every Ruby task, loading this assembly into the shared runtime again each
            ' time.
            Me.LoadAssembly(GetType(IronRuby.StandardLibrary.BigDecimal.BigDecimal).Assembly)
        ElseIf fileName.ToLower.EndsWith(".py") Then
            Me.ScriptType = "Python"
            If IsNothing(PythonEngine) Then
                PythonEngine = IronPython.Hosting.Python.CreateEngine
            End If
            Engine = PythonEngine
        Else
            Throw New Exception("Unsupported script type.")
        End If
        Me.Name = fileName
        ' Must follow the engine choice, because the Script setter compiles non-empty text
        ' straight away.
        Me.Script = script
    End Sub

    Public Sub LoadAssembly(assembly As System.Reflection.Assembly)
        ' The runtime belongs to the shared engine, so a loaded assembly reaches every task of the
        ' same language.
        Engine.Runtime.LoadAssembly(assembly)
    End Sub

    ''' <summary>
    ''' Keyed by the full combined text (script, CRLF, expression); entries are never removed, so
    ''' each distinct expression adds one.
    ''' </summary>
    Private m_compiledCodes As Dictionary(Of String, Tuple(Of ScriptSource, CompiledCode)) = New Dictionary(Of String, Tuple(Of ScriptSource, CompiledCode))

    Public Sub LoadScriptFromGameDirectory(path As String, fileStorage As Foundation.IO.GameDirectory)
        Try
            Using stream = fileStorage.OpenFile(path, Foundation.IO.FileMode.Open, IO.FileAccess.ReadWrite)
                Using sr = New IO.StreamReader(stream)
                    ' Goes through the Script setter, so it compiles immediately only if this task
                    ' has no source yet.
                    Me.Script = sr.ReadToEnd
                    sr.Close()
                End Using
                stream.Close()
            End Using
            ' Makes the host, XNA and resource assemblies reachable from the script once it is
            ' loaded; exceptions from opening or reading reach the caller.
            Me.AddBasicReference(Me)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns True with the value in Result on success, and False for an empty script or any
    ''' exception.
    ''' </summary>
    Public Function Execute(ParamArray args As Global.System.MutableTuple(Of String, Object)()) As Boolean
        Try
            ' Merging happens before the empty check, so even a call that returns False stores its
            ' arguments.
            args = Me.MergeArgs(args)
            If Me.Script = "" Then Return False
            ' Reuses the compiled code while its source still equals Script. After the expression
            ' overload, ScriptSource holds the script plus the expression, so this path recompiles
            ' the plain script.
            If Not IsNothing(ScriptSource) AndAlso ScriptSource.GetCode = Script Then
            Else
                ScriptSource = Engine.CreateScriptSourceFromString(Me.Script)
                CompiledCode = ScriptSource.Compile(New CompilationErrorListener(Me, AddressOf OnCompilationFailed))
            End If
            ' Globals belong to the engine's runtime, which other tasks of the same language
            ' share.
            For Each arg As Global.System.MutableTuple(Of String, Object) In args
                CompiledCode.Engine.Runtime.Globals.SetVariable(arg.Item1, arg.Item2)
            Next
            ' Result changes only on success; a failed run keeps the previous value.
            Me.Result = CompiledCode.Execute()
            Return True
        Catch ex As Exception
            ' LastError is overwritten on each failure and never cleared by a later success.
            Me.LastError = ex
            RaiseEvent OnRuntimeError(Me, New RuntimeErrorEventArgs(ex))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other overload, an empty script or expression throws ArgumentException here,
    ''' which the catch reports as a runtime error.
    ''' </summary>
    Public Function Execute(expression As String, ParamArray args As Global.System.MutableTuple(Of String, Object)()) As Boolean
        Try
            args = Me.MergeArgs(args)
            If String.IsNullOrEmpty(Me.m_script) Then Throw New ArgumentException("Null or empty script to execute.")
            If Not String.IsNullOrEmpty(expression) Then
                ' For example, script "x = 1" and expression "x + 1" give "x = 1" CRLF "x + 1",
                ' compiled once and reused on repeat calls.
                Dim code = Me.m_script & vbCrLf & expression
                ' Uses the cached pair only when its source text still matches the key.
                If Me.m_compiledCodes.ContainsKey(code) AndAlso Me.m_compiledCodes(code).Item1.GetCode = code Then
                    Me.CompiledCode = Me.m_compiledCodes(code).Item2
                Else
                    Me.ScriptSource = Engine.CreateScriptSourceFromString(code)
                    Me.CompiledCode = Me.ScriptSource.Compile(New CompilationErrorListener(Me, AddressOf OnCompilationFailed))
                    Me.m_compiledCodes.Add(code, New Tuple(Of ScriptSource, CompiledCode)(Me.ScriptSource, Me.CompiledCode))
                End If
            Else
                Throw New ArgumentException("Null or empty expression to execute.")
            End If

            For Each arg As Global.System.MutableTuple(Of String, Object) In args
                CompiledCode.Engine.Runtime.Globals.SetVariable(arg.Item1, arg.Item2)
            Next
            Me.Result = CompiledCode.Execute()
            Return True
        Catch ex As Exception
            Me.LastError = ex
            RaiseEvent OnRuntimeError(Me, New RuntimeErrorEventArgs(ex))
            Return False
        End Try
    End Function

    Private Sub OnCompilationFailed(sender As Object, e As CompilationErrorEventArgs)
        RaiseEvent OnCompilationError(sender, e)
    End Sub

    ''' <summary>
    ''' Writes each argument into Parameters and returns every entry as a new tuple, so later
    ''' duplicates win and older entries come along. Example: Parameters {a=1} with args (b,2),(a,3)
    ''' gives {a=3, b=2}.
    ''' </summary>
    Private Function MergeArgs(args As Global.System.MutableTuple(Of String, Object)()) As Global.System.MutableTuple(Of String, Object)()
        For Each arg As Global.System.MutableTuple(Of String, Object) In args
            If Me.Parameters.ContainsKey(arg.Item1) Then
                Me.Parameters(arg.Item1) = arg.Item2
            Else
                Me.Parameters.Add(arg.Item1, arg.Item2)
            End If
        Next
        Dim margs As List(Of Global.System.MutableTuple(Of String, Object)) = New List(Of Global.System.MutableTuple(Of String, Object))
        For Each pair In Me.Parameters
            margs.Add(New Global.System.MutableTuple(Of String, Object)(pair.Key, pair.Value))
        Next
        Return margs.ToArray
    End Function

    Private _Result As Object

    ''' <summary>
    ''' Called with Me, so these assemblies load into this task's shared engine runtime.
    ''' </summary>
    Private Sub AddBasicReference(task As ScriptTask)
        With task
            .LoadAssembly(Me.GetType.Assembly)
            .LoadAssembly(GetType(Microsoft.Xna.Framework.Graphics.SpriteFont).Assembly)
            .LoadAssembly(GetType(Microsoft.Xna.Framework.Graphics.SpriteBatch).Assembly)
            .LoadAssembly(GetType(Microsoft.Xna.Framework.Graphics.GraphicsDevice).Assembly)
            .LoadAssembly(GetType(Microsoft.Xna.Framework.Vector2).Assembly)
            .LoadAssembly(GetType(Microsoft.Xna.Framework.Graphics.Texture2D).Assembly)
            .LoadAssembly(GetType(Microsoft.Xna.Framework.GameTime).Assembly)
            .LoadAssembly(GetType(Microsoft.Xna.Framework.Input.GamePad).Assembly)
            .LoadAssembly(GetType(Ixteria.Resources.ResourceManager.FontObject).Assembly)
            .LoadAssembly(GetType(Ixteria.Resources.ResourceManager.Texture2DObject).Assembly)
            .LoadAssembly(GetType(Ixteria.Resources.ResourceManager.AudioObject).Assembly)
            '' Some basic references
        End With
    End Sub
End Class
