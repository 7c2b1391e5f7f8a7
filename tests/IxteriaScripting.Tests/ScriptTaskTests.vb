Imports System.IO
Imports System.Reflection
Imports Ixteria.Foundation.IO
Imports Ixteria.Foundation.Runtime
Imports Ixteria.Scripting.ScriptingHost
Imports Xunit

' The script engine is shared by every task in the process, so these tests run in one class, one
' after another.
Public Class ScriptTaskTests

    ''' <summary>
    ''' Builds the name and value pair that Execute takes as one parameter.
    ''' </summary>
    Private Shared Function Arg(name As String, value As Object) As Global.System.MutableTuple(Of String, Object)
        Return New Global.System.MutableTuple(Of String, Object)(name, value)
    End Function

    <Fact>
    Public Sub RubyTaskEvaluatesAStringAsRubyStringConverterSendsIt()
        Dim task As New ScriptTask("ConvertString.rb")
        ' The VB text gives the Ruby lines var = "Page \"1\"\tof 2" and var, so Ruby turns the
        ' escapes into quotes and a tab.
        task.Script = "var = """ + "Page \""1\""\tof 2" + """" + vbCrLf + "var"

        Assert.True(task.Execute())
        Assert.Equal("Page ""1""" & vbTab & "of 2", task.Result.ToString)
    End Sub

    <Fact>
    Public Sub GameLoopScriptFromAGameDirectoryAnswersAGameLoopComponentOfTheGame()
        ' A random folder under the temp path keeps each run's game directory apart.
        Dim root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(root)
        File.WriteAllText(Path.Combine(root, "GameLoop.rb"),
            "# The game loop" & vbLf &
            "class GameLoop < Ixteria::Foundation::Runtime::BasicGameLoopGameComponent" & vbLf &
            "  def Update(gameTime)" & vbLf &
            "    if gameTime" & vbLf &
            "      @frames = 1" & vbLf &
            "    end" & vbLf &
            "  end" & vbLf &
            "end" & vbLf)
        ' The task starts with an empty script, and the script is read from the game directory
        ' next.
        Dim task As New ScriptTask("GameLoop.rb", "")

        task.LoadScriptFromGameDirectory("GameLoop.rb", New FileSystemGameDirectory(root))
        ' Loading this assembly lets the Ruby class inherit
        ' Ixteria::Foundation::Runtime::BasicGameLoopGameComponent; it happens before Execute.
        task.LoadAssembly(GetType(BasicGameLoopGameComponent).Assembly)

        Using game As New Microsoft.Xna.Framework.Game()
            ' MyGame becomes a script global for this run, and the last expression, gl, becomes
            ' Result.
            Assert.True(task.Execute("gl = GameLoop.new(MyGame)" & vbCrLf & "gl", Arg("MyGame", game)))
            Dim gameLoop = Assert.IsAssignableFrom(Of BasicGameLoopGameComponent)(task.Result)
            ' The game handed to GameLoop.new is the component's Game.
            Assert.Same(game, gameLoop.Game)
        End Using
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Tally caps each amount at 10, so Add(25) logs "capped 25" and passes 10 on to Meter.Add;
    ''' Broken calls a method nothing defines.
    ''' </summary>
    Private Const TallyScript As String =
        "class Tally < Meter" & vbLf &
        "  def initialize" & vbLf &
        "    @cap = 10" & vbLf &
        "  end" & vbLf &
        "  # Caps each amount, noting it in the log it is handed, then adds it as the base class does." & vbLf &
        "  def Add(amount, log)" & vbLf &
        "    if amount > @cap" & vbLf &
        "      log.Add(""capped "" + amount.ToString)" & vbLf &
        "      amount = @cap" & vbLf &
        "    end" & vbLf &
        "    super(amount, log)" & vbLf &
        "  end" & vbLf &
        "  def Broken" & vbLf &
        "    self.Missing" & vbLf &
        "  end" & vbLf &
        "end"

    <Fact>
    Public Sub ARubyClassOverAVbClass_RunsItsOverrideBodies_AndReportsTheirErrors()
        Dim task As New ScriptTask("Tally.rb", TallyScript)
        task.LoadAssembly(GetType(Meter).Assembly)
        Dim raised As RuntimeErrorEventArgs = Nothing
        AddHandler task.OnRuntimeError, Sub(s, e) raised = e

        ' The last error's text is the assertion message, so a failed run shows the script's
        ' error.
        Assert.True(task.Execute("Tally.new"), If(task.LastError?.ToString, ""))
        Dim meter = Assert.IsAssignableFrom(Of Meter)(task.Result)
        Dim log As New List(Of String)
        ' A VB call to Meter.Add runs the Ruby override: 4 passes uncapped and gives 4, then 25 is
        ' capped to 10 and gives 4 + 10 = 14.
        Assert.Equal(4, meter.Add(4, log))
        Assert.Equal(14, meter.Add(25, log))
        Assert.Equal({"capped 25"}, log)

        ' Calling Missing fails at run time, so Execute returns False and OnRuntimeError carries a
        ' MissingMemberException.
        Assert.False(task.Execute("Tally.new.Broken"))
        Assert.IsType(Of MissingMemberException)(raised.Error)
    End Sub

    <Fact>
    Public Sub ParametersBecomeGlobalsOnEveryExecute()
        Dim task As New ScriptTask("Parameters.rb", "level")
        ' A value set through the task's indexer is a global when Execute runs without arguments,
        ' so the script "level" yields 1.
        task("level") = 1
        Assert.True(task.Execute())
        Assert.Equal(1, task.Result)

        ' An argument passed to Execute overrides the stored value for the run and is written back
        ' into Parameters.
        Assert.True(task.Execute(Arg("level", 2)))
        Assert.Equal(2, task.Result)
        Assert.Equal(2, task.Parameters("level"))
    End Sub

    <Fact>
    Public Sub ALineThatDoesNotParseRaisesOnCompilationError()
        Dim task As New ScriptTask("Broken.rb")
        Dim sender As Object = Nothing
        Dim reported As CompilationErrorEventArgs = Nothing
        AddHandler task.OnCompilationError, Sub(s, e)
                                                sender = s
                                                reported = e
                                            End Sub
        task.Script = "x = 1" & vbCrLf & "y = x +"

        ' The sender is a CompilationErrorListener whose Source is the task.
        Assert.Same(task, Assert.IsType(Of CompilationErrorListener)(sender).Source)
        Assert.Equal(2, reported.SourceSpan.Start.Line)
        Assert.False(task.Execute())
    End Sub

    <Fact>
    Public Sub AFailingRunRaisesOnRuntimeErrorAndSetsLastError()
        ' undefined_name parses, so this script fails only when it runs.
        Dim task As New ScriptTask("Failing.rb", "x = 1" & vbCrLf & "undefined_name")
        Dim raised As RuntimeErrorEventArgs = Nothing
        AddHandler task.OnRuntimeError, Sub(s, e) raised = e

        Assert.False(task.Execute())
        Assert.NotNull(task.LastError)
        ' LastError is the same exception object that the event carries.
        Assert.Same(task.LastError, raised.Error)
    End Sub

    <Fact>
    Public Sub TheExpressionOverloadCachesItsCompiledCode()
        Dim task As New ScriptTask("Cached.rb", "a = 7")

        ' The expression reads a, which the task's script set to 7, so Result is 7.
        Assert.True(task.Execute("a"))
        Dim first = task.CompiledCode
        Assert.True(task.Execute("a"))
        ' Running the same expression again returns the same CompiledCode object instead of
        ' compiling it anew.
        Assert.Same(first, task.CompiledCode)
        Assert.Equal(7, task.Result)
    End Sub

    <Fact>
    Public Sub APythonTaskRunsAndReturnsItsValue_BesideARubyTask()
        Dim ruby As New ScriptTask("Before.rb", "a = 5")
        ' The Python code gives len([1, 2]) * 21 = 2 * 21 = 42.
        Dim task As New ScriptTask("Answer.py", "len([1, 2]) * 21")
        Assert.True(task.Execute(), If(task.LastError?.ToString, ""))
        Assert.Equal(42, task.Result)
        ' Each runs in its own language's engine.
        Assert.True(ruby.Execute(), If(ruby.LastError?.ToString, ""))
        Assert.Equal(5, ruby.Result)
    End Sub

End Class

''' <summary>
''' A VB base class for a Ruby script class.
''' </summary>
Public MustInherit Class Meter
    Public Property Total As Integer
    ''' <summary>
    ''' Overridable so that a script class can replace it; the base version adds the amount to Total
    ''' and returns the new Total.
    ''' </summary>
    Public Overridable Function Add(amount As Integer, log As List(Of String)) As Integer
        Total += amount
        Return Total
    End Function
End Class
