' Builds the game from a package, runs the GameLoop script to obtain the
' BasicGameLoopGameComponent, and drives that component through XNA's Initialize, LoadContent,
' Update and Draw. Initialize registers services, swaps Content for the game-directory manager,
' registers the game as a message filter and binds input. LoadContent prepares the splash image
' and screenshot target, restores saved global state, and sets m_gameLoaded only when the loop has
' loaded. Until then Update skips the loop and Draw shows the splash. Timers and filter
' registration share locked lists with message dispatch.
Imports System.Collections.Generic
Imports System.IO.IsolatedStorage
Imports System.IO
Imports System.Linq
Imports System.Network.Communication
Imports System.Reflection
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports MS.Internal.Threading
Imports Ixteria.Foundation
Imports Ixteria.Common
Imports Ixteria.Common.Component
Imports Ixteria.Common.Helper
Imports Ixteria.Common.Debuger
Imports Ixteria.Common.Expression
Imports Ixteria.Common.Action
Imports Ixteria.Graphics
Imports Ixteria.Graphics.Effects
Imports Ixteria.Resources
Imports Ixteria.Resources.ContentManagers
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.Scripting
Imports Ixteria.Scripting.ScriptingHost
Imports Ixteria.UI.Compoents
Imports Ixteria.UI.Controls
Imports Ixteria.UI.Collections.EmeditedObservableCollection
Imports Ixteria.UI.Effects
Imports Ixteria.UI.Extension
Imports Ixteria.UI.Input
Imports Ixteria.Foundation.IO
Imports Ixteria.Foundation.CompoentModel
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Foundation.Runtime
Imports Ixteria.Foundation.Runtime.Serialization
Imports Ixteria.Foundation.Diagnostics
Imports Ixteria.Foundation.Threading
Imports System.Drawing
Imports Ixteria.Core
Imports Ixteria.Core.Services

Imports Ixteria.UI.Threading

Partial Public Class GameRender

#Region "PRIMATE"

    ''' <summary>
    ''' Created in the constructors before GPUAccelerationEnabled is assigned, because that setter
    ''' changes this manager's profile.
    ''' </summary>
    Private WithEvents m_graphics As GraphicsDeviceManager
    ''' <summary>
    ''' Used both to read Save.dat in LoadContent and to write it in GlobalSave.
    ''' </summary>
    Private m_Serializer As Serializer = New Serializer(SerializationType.Json)

#Region "ISafeNativeMethods"

    ''' <summary>
    ''' Each entry pairs a timer with the time of its last tick, at first of its creation.
    ''' </summary>
    Property Timers As List(Of Tuple(Of Date, Win32Timer)) = New List(Of Tuple(Of Date, Win32Timer)) Implements ISafeNativeMethods.Timers
    Public Property Hwnds As List(Of IMessageFilter) = New List(Of IMessageFilter) Implements ISafeNativeMethods.Hwnds
    ''' <summary>
    ''' Removes every timer matching both hwnd and event ID; if none match, nothing changes.
    ''' </summary>
    Sub KillTimer(hwnd As Integer, nIDEvent As Integer) Implements ISafeNativeMethods.KillTimer
        SyncLock Timers
            Timers.RemoveAll(Function(item) item.Item2.Hwnd = hwnd And item.Item2.EventID = nIDEvent)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Adding the same hwnd and event ID twice keeps two timers. On each tick the timer sends
    ''' WM_TIMER carrying its event ID, and its hwnd is used as the thread ID for both SendMessage
    ''' and Dispatcher.FromThread.
    ''' </summary>
    Sub SetTimer(hwnd As Integer, nIDEvent As Integer, interval As Integer,
                        Optional callback As TickEventHandler = Nothing) _
                 Implements ISafeNativeMethods.SetTimer
        SyncLock Timers
            Dim t = New Win32Timer(hwnd, nIDEvent, interval, callback)
            AddHandler t.Tick,
                Sub(sender, e)
                    SendMessage(t.Hwnd,
                                Message.Create(Dispatcher.FromThread(t.Hwnd), MessageType.WM_TIMER, Nothing,
                                               t.EventID))
                End Sub
            Timers.Add(New Tuple(Of Date, Win32Timer)(Date.Now, t))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs once per Update: a timer ticks on the first frame once Interval has passed since its
    ''' last tick, and the next is measured from then.
    ''' </summary>
    Private Sub UpdateTimers(gameTime As GameTimeEventArgs) Implements ISafeNativeMethods.UpdateTimers
        SyncLock Timers
            ' Iterates over a copy because entries are removed or replaced inside the loop.
            ' FireTick receives the real elapsed time. For example, an interval of 500 ms with
            ' frames at 480 and 510 ms ticks at 510 with 510 ms elapsed.
            For Each t In Timers.ToList
                Dim elapsedTime = Date.Now - t.Item1
                If t.Item2 Is Nothing Then
                    Timers.Remove(t)
                ElseIf t.Item2.Invalid Then
                    Timers.Remove(t)
                Else
                    If elapsedTime.TotalMilliseconds >= t.Item2.Interval Then
                        ' Tuples are immutable, so the entry is replaced with one stamped now,
                        ' before the callback runs.
                        Timers(Timers.IndexOf(t)) = New Tuple(Of Date, Win32Timer)(Date.Now, t.Item2)
                        t.Item2.FireTick(elapsedTime)
                    End If
                End If
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Registration order matters: DispachMessage skips the first two entries for input, and a
    ''' filter registered twice appears twice.
    ''' </summary>
    Public Function RegisterWindowClass(hwnd As IMessageFilter) As Boolean Implements ISafeNativeMethods.RegisterWindowClass
        SyncLock Hwnds
            Hwnds.Add(hwnd)
            Return True
        End SyncLock
    End Function
    ''' <summary>
    ''' Removes the filter, its direct children only (not deeper descendants) and, for a content
    ''' control, its content. Items that are absent are simply not found.
    ''' </summary>
    Public Function UnRegisterWindowClass(hwnd As IMessageFilter) As Boolean Implements ISafeNativeMethods.UnRegisterWindowClass
        SyncLock Hwnds
            Hwnds.Remove(hwnd)

            If TypeOf hwnd Is UIElementBase Then
                For Each child In DirectCast(hwnd, UIElementBase).Children
                    Try
                        Hwnds.Remove(child)
                    Catch ex As Exception

                    End Try
                Next
            End If
            If TypeOf hwnd Is ContentControl Then
                Hwnds.Remove(DirectCast(hwnd, ContentControl).Content)

            End If
            Return True
        End SyncLock

    End Function
    ''' <summary>
    ''' A name already present makes Add throw, and False is returned without changing the map.
    ''' </summary>
    Public Function RegisterWindowMessage(name As String, value As Integer) As Boolean Implements ISafeNativeMethods.RegisterWindowMessage
        Try
            SyncLock MessageHandlers
                MessageHandlers.Add(name, value)
                Return True
            End SyncLock
        Catch ex As Exception
            Return False
        End Try

    End Function
    Public Event Shown(sender As Object, e As EventArgs)


#End Region

#End Region

#Region "Scripting"

    ''' <summary>
    ''' Loads the assemblies scripts may use: XNA graphics, input and media, resource and effect
    ''' types, diagnostics, Windows Forms and threading.
    ''' </summary>
    Private Sub AddBasicReference(spt As ScriptTask)
        With spt
            .LoadAssembly(Me.GetType().Assembly)
            .LoadAssembly(GetType(SpriteFont).Assembly)
            .LoadAssembly(GetType(SpriteBatch).Assembly)
            .LoadAssembly(GetType(GraphicsDevice).Assembly)
            .LoadAssembly(GetType(Vector2).Assembly)
            .LoadAssembly(GetType(Texture2D).Assembly)
            .LoadAssembly(GetType(GameTime).Assembly)
            .LoadAssembly(GetType(GameTimeEventArgs).Assembly)
            .LoadAssembly(GetType(Microsoft.Xna.Framework.Input.GamePad).Assembly)
            .LoadAssembly(GetType(FontObject).Assembly)
            .LoadAssembly(GetType(Texture2DObject).Assembly)
            .LoadAssembly(GetType(AudioObject).Assembly)
            .LoadAssembly(GetType(WpfEffectBase).Assembly)
            .LoadAssembly(GetType(EventArgs(Of Ixteria.UI.Animation.AnimationBase)).Assembly)
            .LoadAssembly(GetType(System.Diagnostics.Debug).Assembly)
            .LoadAssembly(GetType(Microsoft.Xna.Framework.Media.Video).Assembly)
            .LoadAssembly(GetType(System.Windows.Forms.MessageBox).Assembly)
            .LoadAssembly(GetType(System.Threading.Thread).Assembly)
        End With
    End Sub

    ''' <summary>
    ''' Covers only tasks already in ScriptObjects, which is why Initialize adds GameLoop before
    ''' calling this.
    ''' </summary>
    Private Sub BindingScriptTaskOnErrorEvent()
        For Each item In ScriptObjects
            AddHandler item.Value.OnRuntimeError, AddressOf ScriptTask_OnRuntimeError
        Next
    End Sub

    Private Sub BindingScriptTaskOnCompilationFailedEvent()
        For Each item In ScriptObjects
            AddHandler item.Value.OnCompilationError, AddressOf ScriptTask_OnCompilationFailed
        Next
    End Sub

    ''' <summary>
    ''' The sender must be a ScriptTask, or the cast throws inside the handler.
    ''' </summary>
    Private Sub ScriptTask_OnRuntimeError(sender As Object, e As RuntimeErrorEventArgs)
        GameTracer.TraceMessage(
            String.Format(
            "Script {0}" & vbCrLf & "Error: {1}" & vbCrLf & "StackTrace: {2}",
            DirectCast(sender, ScriptTask).Name,
            e.Error.Message, e.Error.StackTrace.ToString))
    End Sub

    ''' <summary>
    ''' The sender must be a CompilationErrorListener. The span is written as start and end
    ''' positions in the source.
    ''' </summary>
    Private Sub ScriptTask_OnCompilationFailed(sender As Object, e As CompilationErrorEventArgs)
        GameTracer.TraceMessage(
             String.Format("Script {0} Error: {1} SourceSpan: {2}",
              DirectCast(sender, CompilationErrorListener).Source.Name,
              e.Message, String.Format("From: {0}, To:{1}",
               e.SourceSpan.Start.ToString, e.SourceSpan.End.ToString)))
    End Sub

#End Region

#Region "Game"

    ''' <summary>
    ''' Requires GamePackage to be set beforehand and throws ArgumentException otherwise. The
    ''' graphics manager comes first because the GPU and icon setters rely on the game's device
    ''' manager and window.
    ''' </summary>
    Public Sub New()
        m_graphics = New GraphicsDeviceManager(Me)
        m_graphics.PreferMultiSampling = True
        If GamePackage Is Nothing Then
            Throw New ArgumentException("Null game package.")
        End If
        With GamePackage
            m_physicalStorage = .PhysicalStorage
            Name = .Name
            Author = .Author
            Fps = .Fps
            GPUAccelerationEnabled = .GPUAccelerationEnabled
            WindowHeight = .WindowHeight
            WindowWidth = .WindowWidth
            m_graphics.IsFullScreen = .IsFullScreen
            Icon = .Image
            GameContentRoot = .GameContentRoot
        End With
    End Sub

    ''' <summary>
    ''' Replaces the shared package for every instance, then copies its settings exactly as the
    ''' parameterless constructor does.
    ''' </summary>
    Public Sub New(package As Ixteria.Core.GamePackage.GamePackageBase)
        m_graphics = New GraphicsDeviceManager(Me)
        m_graphics.PreferMultiSampling = True
        GamePackage = package
        With package
            m_physicalStorage = .PhysicalStorage
            Name = .Name
            Author = .Author
            Fps = .Fps
            GPUAccelerationEnabled = .GPUAccelerationEnabled
            WindowHeight = .WindowHeight
            WindowWidth = .WindowWidth
            m_graphics.IsFullScreen = .IsFullScreen
            Icon = .Image
            GameContentRoot = .GameContentRoot
        End With
    End Sub

    Protected Overrides Sub Initialize()
        Dim gameAssembly As Assembly = Me.GetType().Assembly
        Dim gameLoop As ScriptTask
        Dim resolution As Vector2 = New Vector2()
        With Me
            ' Asks for the package's window size; the resolution actually chosen is written into
            ' resolution.
            m_graphics.TryChangeResolution(New Vector2(.WindowWidth, .WindowHeight), resolution)
        End With
        Services.AddService(GetType(IGameParameterService), Me)
        Services.AddService(GetType(ISafeNativeMethods), Me)
        ' Reads resources embedded in the game assembly, with spaces in the assembly name replaced
        ' by underscores; for example, "My Game" becomes "My_Game".
        m_resourceStreamContentManager = New ResourceStreamContentManager(Content.ServiceProvider, gameAssembly.GetName().Name.Replace(" ", "_"), gameAssembly)
        m_contentManager = New GameDirectoryContentManager(Game.Content.ServiceProvider, GameContentRoot, m_physicalStorage)
        ' Creates a tracer named after the game, with a path of that name under the content root.
        GameTracer = Tracer.Add(Name, Path.Combine(m_contentManager.RootDirectory, Name))
        ' RootDirectory is set on the native manager before it is kept in NativeContent. From the
        ' next line on, Content refers to the game-directory manager.
        Content.RootDirectory = "Content"
        NativeContent = Content
        Content = m_contentManager
        ' The game is registered as the first filter, which puts it among the entries that input
        ' dispatch skips.
        RegisterWindowClass(Me)
        BindingInputDeviceEvent()
        gameLoop = New ScriptTask("GameLoop.rb", "")
        ScriptObjects.Add("GameLoop", gameLoop)
        BindingScriptTaskOnErrorEvent()
        BindingScriptTaskOnCompilationFailedEvent()
        gameLoop.LoadScriptFromGameDirectory(Path.Combine(m_contentManager.RootDirectory, "GameLoop.rb"), m_physicalStorage)
        AddBasicReference(gameLoop)
        ' The script returns a new GameLoop built with MyGame bound to this game. The cast outside
        ' the Try throws when the script returns anything other than a BasicGameLoopGameComponent.
        gameLoop.Execute("gl = GameLoop.new(MyGame)" & vbCrLf & "gl",
                         New MutableTuple(Of String, Object)() {New MutableTuple(Of String, Object)("MyGame", Me)})
        BasicGameLoop = DirectCast(gameLoop.Result, BasicGameLoopGameComponent)
        ' If the loop's Initialize throws, MyBase.Initialize is skipped and the error is only
        ' traced.
        Try
            BasicGameLoop.Initialize()
            MyBase.Initialize()
        Catch ex As Exception
            Debuger.TraceListener.WriteLine(ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub

    Protected Overrides Sub LoadContent()
        SystemSpriteBatch = New SpriteBatch(GraphicsDevice)
        Dim center As Vector2
        Try
            ' Tries an explicit color target without depth buffer first, falling back to the
            ' default constructor when that throws.
            LastScreenShot = New RenderTarget2D(GraphicsDevice, WindowWidth, WindowHeight, False, SurfaceFormat.Color, DepthFormat.None)
        Catch ex As Exception
            LastScreenShot = New RenderTarget2D(GraphicsDevice, WindowWidth, WindowHeight)
        End Try
        m_splashTexture = New Texture2DObject("SplashScreen", "SplashScreen.xnb", m_resourceStreamContentManager.Load(Of Texture2D)("SplashScreen.xnb"))
        ' Integer division centers the splash image: an 800×600 window gives (400, 300), and
        ' subtracting the texture's center anchor places the image's middle there.
        center = New Vector2(WindowWidth \ 2, WindowHeight \ 2)
        m_splashTexturePos = center - m_splashTexture.GetAnchorPoint(AnchorPoint.Center)
        ' An existing save replaces GlobalStatus; if deserializing fails, the current dictionary
        ' stays as it was.
        If m_contentManager.PhysicalStorage.FileExists(SaveDataFileName) Then
            Using s As Stream = m_contentManager.PhysicalStorage.OpenFile(SaveDataFileName, Ixteria.Foundation.IO.FileMode.Open, FileAccess.ReadWrite)
                Try
                    GlobalStatus = m_Serializer.Deserialize(Of Dictionary(Of String, Object))(s)
                Catch ex As Exception
                End Try
            End Using
        End If
        Try
            ' m_gameLoaded becomes True, and Shown is raised, only when both loads succeed.
            ' Otherwise the game stays on the splash and Update skips the loop.
            m_gameLoaded = False
            BasicGameLoop.LoadContent()
            MyBase.LoadContent()
            m_gameLoaded = True
            RaiseEvent Shown(Me, New EventArgs())
        Catch ex As Exception
            Debuger.TraceListener.WriteLine(ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub

    Protected Overrides Sub UnloadContent()
        ' Writes global state before the base unload, so Save.dat reflects the final values.
        GlobalSave()
        MyBase.UnloadContent()
    End Sub

    Protected Overrides Sub Update(gameTime As GameTime)
        Try
            If m_gameLoaded Then
                Dim gameTimeArgs As New GameTimeEventArgs(gameTime)
                Dim msg As Message = Nothing
                ' Takes at most one queued message per frame from this thread's queue, removing
                ' it, before timers and the loop update.
                If PeekMessage(msg, Thread.CurrentThread.ThreadID, True) Then
                    WndProc(msg)
                End If
                UpdateTimers(gameTimeArgs)
                BasicGameLoop.Update(gameTimeArgs)
            End If
        Catch ex As Exception
            Debuger.TraceListener.WriteLine(ex.Message & ex.StackTrace.ToString)
        End Try
        ' The base update runs even before loading completes or after an error, so components such
        ' as InputManager keep updating.
        MyBase.Update(gameTime)
    End Sub

    ''' <summary>
    ''' Before loading completes, draws the splash on a grey background; if there is no splash
    ''' texture either, nothing is drawn.
    ''' </summary>
    Private Sub OnDraw(gameTime As GameTime)
        Dim gameTimeArgs As GameTimeEventArgs
        Try
            If m_gameLoaded Then
                gameTimeArgs = New GameTimeEventArgs(gameTime)
                BasicGameLoop.Draw(gameTimeArgs)
                MyBase.Draw(gameTime)
            ElseIf m_splashTexture IsNot Nothing Then
                GraphicsDevice.Clear(New Microsoft.Xna.Framework.Color(200, 200, 200))
                SystemSpriteBatch.Begin(SpriteSortMode.Deferred, BlendState.AlphaBlend)
                SystemSpriteBatch.Draw(m_splashTexture.Texture, m_splashTexturePos, Microsoft.Xna.Framework.Color.White)
                SystemSpriteBatch.End()
                MyBase.Draw(gameTime)
            End If
        Catch ex As Exception
            Debuger.TraceListener.WriteLine(ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub

    Protected Overrides Sub Draw(gameTime As GameTime)
        ' A capture frame renders only into LastScreenShot, under its lock, without the black
        ' clear. EndTakeScreenShot then restores the back buffer.
        If m_screenShotRequested Then
            SyncLock LastScreenShot
                GraphicsDevice.SetRenderTarget(LastScreenShot)
                OnDraw(gameTime)
                EndTakeScreenShot()
            End SyncLock
        Else
            GraphicsDevice.Clear(Microsoft.Xna.Framework.Color.Black)
            OnDraw(gameTime)
        End If
    End Sub

    Private Sub OnInputDataArrived(sender As Object, e As InputEventArgs)
        Try
            If m_gameLoaded Then
                ' Wraps the input event as a message carrying its handler. A fresh target object
                ' ensures it matches no registered filter by Equals.
                Dim msg As Message = Message.Create(Nothing, e.Message, e.ChangedProperty, DirectCast(sender, InputHandler))
                msg.HWnd = New Object()
                TranslateMessage(msg)
                DispachMessage(msg)
            End If
        Catch ex As Exception
            Debuger.TraceListener.WriteLine(ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub

    Private Sub GameRender_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Tracer.Default.TraceMessage(String.Format("Game is being disposed at {0}...", Date.Now.ToString))
        ' Ends the whole process at once, so nothing after this handler runs.
        Process.GetCurrentProcess().Kill()
    End Sub

    Private Sub GameRender_Exiting(sender As Object, e As EventArgs) Handles Me.Exiting
        Tracer.Default.TraceMessage(String.Format("Game is exiting at {0}...", Date.Now.ToString))
    End Sub

#End Region


End Class
