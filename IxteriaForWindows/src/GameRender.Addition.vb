' Exposes game parameters, name-keyed resources and a global key/value store as services, and
' routes messages among registered filters. Resources are read from subfolders of GameContentRoot
' through m_contentManager, so the Load methods depend on Initialize having created that manager.
' GlobalStatus collects values from the GlobalSet methods, and GlobalSave writes it to Save.dat.
' Input handlers raise events that become messages. TranslateMessage maps a message type back to a
' registered name, and DispachMessage hands the message either to its target filter or, for input,
' to the first ordered filter in Hwnds that accepts it. Queue calls pass through to ThreadPool,
' keyed by thread ID.
Imports System.Collections.Generic
Imports System.IO.IsolatedStorage
Imports System.IO
Imports System.Linq
Imports System.Network.Communication
Imports System.Reflection
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Foundation
Imports Ixteria.Core.Services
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

Partial Public Class GameRender

    Inherits Microsoft.Xna.Framework.Game
    Implements IGameParameterService
    Implements IEventsMappingService
    Implements IMessageFilter
    Implements ISafeNativeMethods


#Region "Properties"
    ''' <summary>
    ''' Shared, so one package serves every GameRender instance. The parameterless constructor
    ''' throws unless this is set beforehand, and PhysicalStorage reads through it.
    ''' </summary>
    Protected Friend Shared Property GamePackage As Ixteria.Core.GamePackage.GamePackageBase

    ''' <summary>
    ''' Initialize adds the "GameLoop" entry here before binding error handlers, and those handlers
    ''' reach only the tasks present at binding time.
    ''' </summary>
    Public Property ScriptObjects As Dictionary(Of String, ScriptTask) = New Dictionary(Of String, ScriptTask)
    ''' <summary>
    ''' Initialize sets this from the object the GameLoop script returns; LoadContent, Update and
    ''' Draw all call into it.
    ''' </summary>
    Public Property BasicGameLoop As BasicGameLoopGameComponent
    Public ReadOnly Property PhysicalStorage As Ixteria.Foundation.IO.GameDirectory
        Get
            ' Reads the shared package rather than m_physicalStorage, although the constructors
            ' copy the same package value into that field.
            Return GamePackage.PhysicalStorage
        End Get
    End Property

    Public Property Name As String Implements IGameParameterService.Name
    Public Property Author As String Implements IGameParameterService.Author
    Public Property WindowHeight As Integer Implements IGameParameterService.WindowHeight
    Public Property WindowWidth As Integer Implements IGameParameterService.WindowWidth
    Public Property GameContentRoot As String Implements IGameParameterService.GameContentRoot

    ''' <summary>
    ''' Keeps XNA's own content manager once Initialize replaces Content with the game-directory
    ''' manager.
    ''' </summary>
    Public Property NativeContent As Microsoft.Xna.Framework.Content.ContentManager


    Public Property LoadProgress As Integer = 0 Implements IGameParameterService.LoadProgress
    Public Property SpriteBatchs As Dictionary(Of String, SpriteBatch) = New Dictionary(Of String, SpriteBatch) Implements IGameParameterService.SpriteBatchs
    Public Property Fonts As Dictionary(Of String, FontObject) = New Dictionary(Of String, FontObject) Implements IGameParameterService.Fonts
    ''' <summary>
    ''' Keys are asset file names without extension. A second asset with the same base name makes
    ''' Dictionary.Add throw and stops the loading loop.
    ''' </summary>
    Public Property Textures As Dictionary(Of String, Texture2DObject) = New Dictionary(Of String, Texture2DObject) Implements IGameParameterService.Textures
    Public Property Audios As Dictionary(Of String, AudioObject) = New Dictionary(Of String, AudioObject) Implements IGameParameterService.Audios
    ''' <summary>
    ''' Holds effect types built by reflection, keyed by type name, and compiled effect files, keyed
    ''' by file name. A file named like an effect type therefore throws on Add.
    ''' </summary>
    Public Property Effects As Dictionary(Of String, EffectBase) = New Dictionary(Of String, EffectBase) Implements IGameParameterService.Effects
    ''' <summary>
    ''' Keyed by script file name without ".rb", and filled by LoadAllPages.
    ''' </summary>
    Public Property Pages As Dictionary(Of String, Page) = New Dictionary(Of String, Page)

    ''' <summary>
    ''' Created in LoadContent at window size; Draw renders one frame into it when a screenshot is
    ''' requested.
    ''' </summary>
    Public Property LastScreenShot As RenderTarget2D Implements IGameParameterService.LastScreenShot

    ''' <summary>
    ''' The value is the target frame interval in ticks of 100 ns, not a frame count. For example,
    ''' 166667 gives about 16.7 ms, roughly 60 frames a second.
    ''' </summary>
    Public Property Fps As Long Implements IGameParameterService.Fps
        Get
            Return TargetElapsedTime.Ticks
        End Get
        Set(value As Long)
            TargetElapsedTime = TimeSpan.FromTicks(value)
        End Set
    End Property

    Private m_GPUAccelerationEnabled As Boolean = False
    Public Property GPUAccelerationEnabled As Boolean Implements IGameParameterService.GPUAccelerationEnabled
        Get
            Return m_GPUAccelerationEnabled
        End Get
        Set(value As Boolean)
            ' Turning the flag on asks for the HiDef profile. If setting the profile throws, the
            ' flag stays False. Turning it off always returns to Reach.
            If value = True Then
                Try
                    Graphics.GraphicsProfile = GraphicsProfile.HiDef
                    m_GPUAccelerationEnabled = True
                Catch ex As Exception
                    m_GPUAccelerationEnabled = False
                End Try
            Else
                m_GPUAccelerationEnabled = value
                Graphics.GraphicsProfile = GraphicsProfile.Reach
            End If
        End Set
    End Property

    Public Property GameTracer As Tracer Implements IGameParameterService.GameTracer

    ''' <summary>
    ''' True when at least one installed adapter supports HiDef, whatever profile is currently
    ''' selected.
    ''' </summary>
    Public ReadOnly Property IsHiDefSupported As Boolean Implements IGameParameterService.IsHiDefSupported
        Get
            For Each adapter As GraphicsAdapter In GraphicsAdapter.Adapters
                If adapter.IsProfileSupported(GraphicsProfile.HiDef) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Private m_icon As Bitmap
    ''' <summary>
    ''' The setter also pushes the bitmap onto the window through its handle, so the window must
    ''' already exist when this is set.
    ''' </summary>
    Public Property Icon As Bitmap

        Get
            Return m_icon
        End Get
        Set(value As Bitmap)
            m_icon = value
            ModuleHelper.ChangeWindowIcon(Window.Handle, m_icon)
        End Set
    End Property
    ''' <summary>
    ''' Only raises a flag. The next Draw renders into LastScreenShot and then calls
    ''' EndTakeScreenShot, so each request captures one frame.
    ''' </summary>
    Public Sub BeginTakeScreenShot() Implements IGameParameterService.BeginTakeScreenShot
        m_screenShotRequested = True
    End Sub

    ''' <summary>
    ''' Clears the flag and restores the back buffer as the render target. Draw calls this right
    ''' after capturing.
    ''' </summary>
    Public Sub EndTakeScreenShot() Implements IGameParameterService.EndTakeScreenShot
        m_screenShotRequested = False
        GraphicsDevice.SetRenderTarget(Nothing)
    End Sub

    ''' <summary>
    ''' Script-visible shared state. LoadContent replaces this dictionary with the contents of
    ''' Save.dat when that file deserializes, and UnloadContent writes it back through GlobalSave.
    ''' </summary>
    Public Property GlobalStatus As Dictionary(Of String, Object) = New Dictionary(Of String, Object) Implements IGameParameterService.GlobalStatus
    Public ReadOnly Property Game As Game Implements IEventsMappingService.Game, IGameParameterService.Game
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property Graphics As GraphicsDeviceManager Implements IEventsMappingService.Graphics, IGameParameterService.Graphics
        Get
            Return m_graphics
        End Get
    End Property
    Public Property RootFrame As Frame
    Public Property InputManager As InputManager
    ''' <summary>
    ''' Maps message names to message types. It is filled from MessageMapping attributes on input
    ''' handlers and from RegisterWindowMessage, and TranslateMessage searches it by value.
    ''' </summary>
    Public Property MessageHandlers As Dictionary(Of String, MessageType) = New Dictionary(Of String, MessageType) Implements IEventsMappingService.MessageHandlers

#End Region

#Region "Methods"
    Private m_appSettings As IsolatedStorageSettings = IsolatedStorageSettings.ApplicationSettings
    Private m_physicalStorage As Ixteria.Foundation.IO.GameDirectory
    Private m_gameName As String
    Private m_gameLoaded As Boolean = False
    Private m_screenShotRequested As Boolean = False

    Private m_contentManager As GameDirectoryContentManager
    Private m_resourceStreamContentManager As ResourceStreamContentManager

    Private m_splashTexture As Texture2DObject
    Private m_splashTexturePos As Vector2

    Private m_mouseInputHandler As MouseInputHandler
    Private m_keyboardInputHandler As KeyboardInputHandler


    ''' <summary>
    ''' Save.dat sits directly under the content root; for example, GameContentRoot "Game" gives
    ''' "Game\Save.dat".
    ''' </summary>
    Private ReadOnly Property SaveDataFileName As String
        Get
            Return Path.Combine(GameContentRoot, "Save.dat")
        End Get
    End Property

    ''' <summary>
    ''' Loads each ".xnb" entry (extension matched case-insensitively) of the Images folder,
    ''' prefixing it with "Images" so the asset path is relative to the content root. For example,
    ''' "hero.xnb" loads "Images\hero.xnb" and is stored under "hero".
    ''' </summary>
    Sub LoadAllTexutres()

        Dim texturesList As List(Of String) = g_fileStorage.GetFiles(GameContentRoot & "\Images")

        For Each assetName As String In From texture As String In texturesList Where texture.ToLower.EndsWith(".xnb")
            assetName = Path.Combine("Images", assetName)
            Textures.Add(Path.GetFileNameWithoutExtension(assetName),
                         m_contentManager.LoadTexture2D(assetName))
        Next
    End Sub
    ''' <summary>
    ''' Follows the texture scheme for the Fonts folder: "title.xnb" loads "Fonts\title.xnb" and is
    ''' stored under "title".
    ''' </summary>
    Sub LoadAllFonts()
        Dim fontsList As List(Of String) = g_fileStorage.GetFiles(GameContentRoot & "\Fonts")

        For Each assetName As String In From font As String In fontsList Where font.ToLower.EndsWith(".xnb")
            assetName = Path.Combine("Fonts", assetName)
            Fonts.Add(Path.GetFileNameWithoutExtension(assetName), m_contentManager.LoadSpriteFont(assetName))
        Next
    End Sub
    ''' <summary>
    ''' Follows the texture scheme for the Audios folder, storing each sound under its base file
    ''' name.
    ''' </summary>
    Sub LoadAllAudios()
        Dim audiosList As List(Of String) = g_fileStorage.GetFiles(GameContentRoot & "\Audios")

        For Each assetName As String In From audio As String In audiosList Where audio.ToLower.EndsWith(".xnb")
            assetName = Path.Combine("Audios", assetName)
            Audios.Add(Path.GetFileNameWithoutExtension(assetName), m_contentManager.LoadAudio(assetName))
        Next
    End Sub
    ''' <summary>
    ''' Builds one Page per ".rb" script in Pages, each bound to RootFrame, the game storage and
    ''' both script error handlers. Any exception, including a duplicate page name, ends the loop
    ''' and is only traced, so pages added before it remain.
    ''' </summary>
    Sub LoadAllPages()
        Try
            Dim scriptsList As List(Of String) =
                            g_fileStorage.GetFiles(GameContentRoot & "\Pages").Where(Function(item) item.ToLower.EndsWith(".rb")).ToList
            Dim runtimeError As EventHandler(Of RuntimeErrorEventArgs) = AddressOf ScriptTask_OnRuntimeError
            Dim compilationError As EventHandler(Of CompilationErrorEventArgs) = AddressOf ScriptTask_OnCompilationFailed
            For Each assetName As String In scriptsList
                Dim pageName = Path.GetFileNameWithoutExtension(assetName)
                assetName = Path.Combine(GameContentRoot, "Pages", assetName)
                Pages.Add(pageName, Page.LoadFromGameDirectory(RootFrame, _
                                                            assetName, _
                                                            m_physicalStorage, runtimeError, compilationError))
            Next
        Catch ex As Exception
            Debuger.TraceListener.WriteLine(
            ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' First creates one instance of every exported type whose name ends in "Effect" from the
    ''' WpfEffectBase assembly, passing this game to its constructor. Then it wraps each compiled
    ''' ".xnb" effect file in an EffectBase. A type that cannot be created or cast makes the whole
    ''' call throw.
    ''' </summary>
    Sub LoadAllEffect(Optional isGPUEnabled As Boolean = False)
        Dim effectTypes = (From item As Type In GetType(WpfEffectBase).Assembly.ExportedTypes
                           Where item.Name.EndsWith("Effect")
                           Select item).ToList

        effectTypes.ForEach(Sub(item)
                                Dim effect = DirectCast(Activator.CreateInstance(item, Me), EffectBase)
                                Effects.Add(item.Name, effect)
                            End Sub)

        Dim effectsList As List(Of String) = g_fileStorage.GetFiles(GameContentRoot & "\Effects")

        For Each assetName As String In From effect As String In effectsList Where effect.ToLower.EndsWith(".xnb")
            assetName = Path.Combine("Effects", assetName)
            Effects.Add(Path.GetFileNameWithoutExtension(assetName), _
                        New EffectBase(Me, m_contentManager.Load(Of Effect)(assetName)))
        Next

    End Sub

    ''' <summary>
    ''' Returns the trimmed lines of a text asset, dropping blank lines and those starting with "#".
    ''' Splitting is on CR LF only, so a file with bare LF endings comes back as one line.
    ''' </summary>
    Public Function LoadScript(relativePath As String) As List(Of String)

        Dim result As New List(Of String)

        Dim scripts As String = m_contentManager.LoadAllText(relativePath)

        Dim lines() As String
        lines = scripts.Split(New String() {ControlChars.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        For Each line As String In lines
            line = line.Trim
            If Not line.StartsWith("#") _
                And line.Trim <> "" Then
                result.Add(line)
            End If
        Next

        Return result

    End Function
    ''' <summary>
    ''' Each line "a,b,c" maps every field except the last to the last field, and also maps the last
    ''' field to itself. For example, "up,w,UP" gives up→UP, w→UP and UP→UP. Lines with fewer than
    ''' two fields are skipped, and fields are not trimmed. A key seen again keeps its first value,
    ''' and the repeat is traced.
    ''' </summary>
    Public Function LoadScriptDictionary(relativePath As String) As Dictionary(Of String, String)

        Dim result As New Dictionary(Of String, String)

        Dim scripts As String = m_contentManager.LoadAllText(relativePath)

        Dim lines() As String
        lines = scripts.Split(New String() {ControlChars.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        For Each line As String In lines
            Dim parts = line.Split(","c)
            If parts.Length >= 2 Then
                Dim value = parts.Last
                For Each key In parts.Take(parts.Length - 1)
                    If Not result.ContainsKey(key) Then
                        result.Add(key, value)
                    Else
                        Debuger.TraceListener.WriteLine("Duplicated key {0} found.", key)
                    End If
                Next
                If Not result.ContainsKey(value) Then
                    result.Add(value, value)
                Else
                    Debuger.TraceListener.WriteLine("Duplicated key {0} found.", value)
                End If
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Looks the name up in Textures, then Fonts, then Audios, and stores the first match under
    ''' globalName, overwriting any earlier value. A name present in both Textures and Fonts
    ''' therefore stores the texture. An unknown name throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub GlobalSetResource(resourceName As String, globalName As String)
        Try
            If Textures.ContainsKey(resourceName) Then
                If GlobalStatus.ContainsKey(globalName) Then
                    GlobalStatus(globalName) = Textures(resourceName)
                Else
                    GlobalStatus.Add(globalName, Textures(resourceName))
                End If
            ElseIf Fonts.ContainsKey(resourceName) Then
                If GlobalStatus.ContainsKey(globalName) Then
                    GlobalStatus(globalName) = Fonts(resourceName)
                Else
                    GlobalStatus.Add(globalName, Fonts(resourceName))
                End If
            ElseIf Audios.ContainsKey(resourceName) Then
                If GlobalStatus.ContainsKey(globalName) Then
                    GlobalStatus(globalName) = Audios(resourceName)
                Else
                    GlobalStatus.Add(globalName, Audios(resourceName))
                End If
            Else
                Throw New ArgumentOutOfRangeException(
                    "The given key is not found in the loaded resources.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Adds globalName or overwrites its value, so a repeated name keeps only the latest object.
    ''' </summary>
    Public Sub GlobalSetValue(globalName As String, obj As Object)
        Try
            If GlobalStatus.ContainsKey(globalName) Then
                GlobalStatus(globalName) = obj
            Else
                GlobalStatus.Add(globalName, obj)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Behaves like GlobalSetValue; the type parameter only fixes the static type of obj.
    ''' </summary>
    Public Sub GlobalSetObject(Of T)(globalName As String, obj As T)
        Try
            If GlobalStatus.ContainsKey(globalName) Then
                GlobalStatus(globalName) = obj
            Else
                GlobalStatus.Add(globalName, obj)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' A missing key is added with Nothing, so later ContainsKey checks find it and GlobalSave
    ''' writes it. Any exception, such as a failed conversion of the stored value to T, returns
    ''' Nothing, the default of T.
    ''' </summary>
    Function GlobalGet(Of T)(globalName As String) As T
        Try
            If GlobalStatus.ContainsKey(globalName) Then
                Return GlobalStatus(globalName)
            Else
                GlobalStatus.Add(globalName, Nothing)
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Serializes GlobalStatus to JSON and overwrites Save.dat through the content manager's
    ''' storage; stored values must be serializable or this throws.
    ''' </summary>
    Sub GlobalSave()

        Using m As MemoryStream = m_Serializer.Serialize(Of Dictionary(Of String, Object))(GlobalStatus)
            Using s As Stream = m_contentManager.PhysicalStorage.OpenFile(SaveDataFileName, Ixteria.Foundation.IO.FileMode.Create, FileAccess.ReadWrite)
                Dim buffer() As Byte = m.ToArray
                s.Write(buffer, 0, buffer.Length)
                s.Flush()
                s.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Sets up mouse and keyboard handlers under an InputManager whose UpdateOrder of
    ''' Integer.MinValue puts it ahead of every other component. Each handler's data event is routed
    ''' to OnInputDataArrived, and its MessageMapping attributes are merged into MessageHandlers,
    ''' where the first mapping of a name wins. Finally the game is published as
    ''' IEventsMappingService and the manager is added to Components.
    ''' </summary>
    Private Sub BindingInputDeviceEvent()
        InputManager = New InputManager(Me.Game) With {.UpdateOrder = Integer.MinValue}
        m_mouseInputHandler = New MouseInputHandler(Me.Game) With
            {.MouseSensitive = GamePackage.MouseSensitive}
        m_keyboardInputHandler = New KeyboardInputHandler(Me.Game)
        InputManager.InputHandlers.Add(m_mouseInputHandler)
        InputManager.InputHandlers.Add(m_keyboardInputHandler)
        For Each item As InputHandler In InputManager.InputHandlers
            item.Enabled = True
            AddHandler item.DataArraived, AddressOf OnInputDataArrived

            For Each p As PropertyInfo In item.GetType() _
                        .GetProperties()
                For Each attr As Attribute In Attribute.GetCustomAttributes(p)
                    Dim ma As MessageMappingAttribute = TryCast(attr, MessageMappingAttribute)
                    If ma IsNot Nothing Then

                        For Each kp In ma.MessageMappings

                            If Not MessageHandlers.ContainsKey(kp.Key) Then MessageHandlers.Add(kp.Key, kp.Value)

                        Next
                    End If
                Next

            Next
        Next
        Services.AddService(GetType(IEventsMappingService), Me)
        Components.Add(InputManager)
    End Sub
#End Region

#Region "IMessageMapping"

    ''' <summary>
    ''' Returns True when some filter handled an input message and False when none did. For other
    ''' messages it returns what the target filter reports, or True when no filter takes the
    ''' message.
    ''' </summary>
    Public Function DispachMessage(ByRef m As Message) As Boolean Implements IMessageFilter.DispachMessage, ISafeNativeMethods.DispachMessage
        Dim result As Boolean = True
        If m.IsInputMessage Then
            ' Input starts with Result True. The And with result, which is always True here,
            ' leaves whatever the accepting filter wrote.
            m.Result = True
            ' The first two registered filters never get input here; the game registers itself in
            ' Initialize. The rest are ordered active elements first, then higher ZIndex, then
            ' deeper level under RootFrame, then the later-registered, drawn on top (the sort is
            ' stable on the reversed list); filters that are not UI elements come last.
            Dim wnds = (From w In Hwnds.Skip(2).Reverse()
                        Order By (TypeOf w Is UIElementBase AndAlso DirectCast(w, UIElementBase).IsActive) Descending,
                                 If(TypeOf w Is UIElementBase, DirectCast(w, UIElementBase).ZIndex, -1.0F) Descending,
                                 If(RootFrame Is Nothing OrElse Not TypeOf w Is UIElementBase OrElse Not DirectCast(w, UIElementBase).IsActive, -1, RootFrame.GetLevel(DirectCast(w, UIElementBase))) Descending).ToList()
            For Each w In wnds
                If w.WndProc(m) Then
                    m.Result = DirectCast(m.Result, Boolean) And result
                    Return True
                End If
            Next
            Return False

        End If
        ' With no target the message goes to RootFrame, and to this game only when RootFrame
        ' declines it: the game translates it (its WndProc would hand it straight back here).
        ' Without a RootFrame nothing handles it and True is returned.
        If m.HWnd Is Nothing Then
            If RootFrame IsNot Nothing Then
                If Not RootFrame.WndProc(m) Then
                    Return TranslateMessage(m)
                End If
            End If
        ElseIf TypeOf m.HWnd Is IMessageFilter Then
            Return CType(m.HWnd, IMessageFilter).WndProc(m)
        Else
            ' Any other target is matched against registered filters by Equals. When no match
            ' accepts the message, it falls through to True. OnInputDataArrived gives each message
            ' a fresh object as target, which matches nothing here.
            For Each hwnd In Hwnds
                If hwnd.Equals(m.HWnd) Then
                    If hwnd.WndProc(m) Then
                        m.Result = DirectCast(m.Result, Boolean) And result
                        Return DirectCast(m.Result, Boolean)
                    End If
                End If
            Next

        End If

        Return True

    End Function

    ''' <summary>
    ''' The queue methods forward to ThreadPool, and the tid arguments select which thread's queue
    ''' is used.
    ''' </summary>
    Public Function GetMessage(ByRef m As Message, tid As Integer) As Boolean Implements ISafeNativeMethods.GetMessage
        Return ThreadPool.GetMessage(m, tid)
    End Function

    Public Function PeekMessage(ByRef m As Message, tid As Integer, _
                                removeMessage As Boolean) As Boolean Implements ISafeNativeMethods.PeekMessage
        Return ThreadPool.PeekMessage(m, tid, removeMessage)
    End Function

    Public Function PostMessage(tid As Integer, m As Message) As Boolean _
                                                                Implements ISafeNativeMethods.PostMessage
        Return ThreadPool.PostMessage(tid, m)
    End Function

    Public Function SendMessage(tid As Integer, m As Message) As Boolean _
                                                                Implements ISafeNativeMethods.SendMessage
        Return ThreadPool.SendMessage(tid, m)
    End Function

    Public Function GetQueueStatus(flag As UInt32) As UInt32 Implements ISafeNativeMethods.GetQueueStatus
        Return ThreadPool.GetQueueStatus(flag)
    End Function

    ''' <summary>
    ''' The from and to values pass to ThreadPool to restrict which message types are taken from the
    ''' queue.
    ''' </summary>
    Public Function GetMessage(ByRef m As Message, tid As Integer, from As MessageType,
                               [to] As MessageType) As Boolean _
                                                   Implements ISafeNativeMethods.GetMessage
        Return ThreadPool.GetMessage(m, tid, from, [to])
    End Function

    Public Function PeekMessage(ByRef m As Message, tid As Integer, from As MessageType,
                                [to] As MessageType, removeMessage As Boolean) As Boolean _
                                                                            Implements ISafeNativeMethods.PeekMessage
        Return ThreadPool.PeekMessage(m, tid, from, [to], removeMessage)
    End Function

    ''' <summary>
    ''' Posts to the calling thread's own queue.
    ''' </summary>
    Public Function PostMessage(m As Message) As Boolean _
                                                                Implements ISafeNativeMethods.PostMessage
        Return PostMessage(Thread.CurrentThread.ThreadID, m)
    End Function

    ''' <summary>
    ''' Sends to the calling thread's own queue.
    ''' </summary>
    Public Function SendMessage(m As Message) As Boolean _
                                                                Implements ISafeNativeMethods.SendMessage
        Return SendMessage(Thread.CurrentThread.ThreadID, m)
    End Function

    ''' <summary>
    ''' Never cancels, so WndProc always goes on to dispatch.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Message) As Boolean _
                                                                Implements IMessageFilter.PreFilterMessage
        Return False
    End Function

    ''' <summary>
    ''' Reverse lookup: when any registered name maps to this message type, Result becomes the first
    ''' such name enumerated and True is returned. Otherwise Result is left unchanged and False is
    ''' returned. For example, with "Jump" and "Fire" both mapped to WM_KEYDOWN, only the first one
    ''' enumerated is reported.
    ''' </summary>
    Public Function TranslateMessage(ByRef m As Message) As Boolean _
                                                                Implements IMessageFilter.TranslateMessage, ISafeNativeMethods.TranslateMessage
        If MessageHandlers.ContainsValue(m.Message) Then
            Dim messageValue = m.Message
            m.Result = MessageHandlers.First(Function(item) item.Value = messageValue).Key
            If (TypeOf (m.WParam) Is KeyboardInputHandler) AndAlso (m.Message = MessageType.WM_KEYDOWN) Then

            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Translates first, then dispatches. The result is True only when both steps return True, and
    ''' And evaluates both steps.
    ''' </summary>
    Public Function WndProc(ByRef m As Message) As Boolean Implements IMessageFilter.WndProc
        Dim result = TranslateMessage(m)
        Dim isCancel = PreFilterMessage(m)
        If Not isCancel Then
            result = result And DispachMessage(m)
        End If
        Return result
    End Function
#End Region

End Class
