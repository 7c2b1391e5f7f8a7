' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework): the game, its window, its components,
' its services and its clock. The window is a plain WinForms form and Run drives the game loop on
' the calling thread; nothing is rendered.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework

    Public Class Game
        Implements IDisposable

        Private ReadOnly m_form As GameForm
        Private ReadOnly m_window As GameWindow
        Private ReadOnly m_services As New GameServiceContainer()
        Private ReadOnly m_components As GameComponentCollection
        Private m_content As ContentManager
        Private m_targetElapsedTime As TimeSpan = TimeSpan.FromTicks(166667)
        Private m_isActive As Boolean
        Private m_exitRequested As Boolean
        Private m_windowClosed As Boolean
        Private m_isDisposed As Boolean
        Friend m_initialized As Boolean
        Friend ReadOnly m_notYetInitialized As New List(Of IGameComponent)
        Friend m_graphicsManager As GraphicsDeviceManager

        Public Event Exiting As EventHandler(Of EventArgs)
        Public Event Disposed As EventHandler(Of EventArgs)

        ''' <summary>Creates the game window (not shown until Run), the services and the content manager.</summary>
        Public Sub New()
            m_form = New GameForm()
            m_form.Text = Me.GetType().Assembly.GetName().Name
            m_window = New GameWindow(m_form)
            m_components = New GameComponentCollection(Me)
            m_content = New ContentManager(m_services)
            AddHandler m_form.Activated, Sub() m_isActive = True
            AddHandler m_form.Deactivate, Sub() m_isActive = False
            AddHandler m_form.FormClosed, Sub() m_windowClosed = True
            Input.Mouse.Attach(m_form)
            Input.Keyboard.Attach(m_form)
        End Sub

        Public ReadOnly Property Services As GameServiceContainer
            Get
                Return m_services
            End Get
        End Property

        Public ReadOnly Property Components As GameComponentCollection
            Get
                Return m_components
            End Get
        End Property

        Public Property Content As ContentManager
            Get
                Return m_content
            End Get
            Set(value As ContentManager)
                If value Is Nothing Then Throw New ArgumentNullException("value")
                m_content = value
            End Set
        End Property

        Public ReadOnly Property GraphicsDevice As GraphicsDevice
            Get
                If m_graphicsManager Is Nothing Then Return Nothing
                Return m_graphicsManager.GraphicsDevice
            End Get
        End Property

        Public ReadOnly Property Window As GameWindow
            Get
                Return m_window
            End Get
        End Property

        ''' <summary>True while the game window is the active window.</summary>
        Public ReadOnly Property IsActive As Boolean
            Get
                Return m_isActive
            End Get
        End Property

        ''' <summary>The time between two updates; must be above zero.</summary>
        Public Property TargetElapsedTime As TimeSpan
            Get
                Return m_targetElapsedTime
            End Get
            Set(value As TimeSpan)
                If value <= TimeSpan.Zero Then Throw New ArgumentOutOfRangeException("value", "The time must be greater than zero.")
                m_targetElapsedTime = value
            End Set
        End Property

        ''' <summary>
        ''' Creates the device, initialises the game (components, then LoadContent), shows the window
        ''' and calls Update and Draw every TargetElapsedTime until Exit is called or the window is
        ''' closed; then UnloadContent, Exiting, Dispose and Disposed.
        ''' </summary>
        Public Sub Run()
            ' Without a GraphicsDeviceManager, this stub runs on with GraphicsDevice as Nothing,
            ' and Initialize skips LoadContent. XNA's Game throws InvalidOperationException when
            ' no graphics device service is registered.
            If m_graphicsManager IsNot Nothing Then m_graphicsManager.CreateDevice()
            Initialize()
            Dim clock = Stopwatch.StartNew()
            Dim totalTime = TimeSpan.Zero
            Update(New GameTime(totalTime, TimeSpan.Zero, False))
            If Not m_exitRequested Then
                m_form.Show()
                m_isActive = m_isActive OrElse Form.ActiveForm Is m_form OrElse m_form.ContainsFocus
            End If
            Dim lastTick = clock.Elapsed
            Dim pending = TimeSpan.Zero
            Do Until m_exitRequested OrElse m_windowClosed
                Application.DoEvents()
                If m_exitRequested OrElse m_windowClosed Then Exit Do
                Dim now = clock.Elapsed
                pending += now - lastTick
                lastTick = now
                Dim target = m_targetElapsedTime
                If pending < target Then
                    Thread.Sleep(Math.Max(1, CInt((target - pending).TotalMilliseconds)))
                    Continue Do
                End If
                ' More than one step behind: catch up with at most a few fixed steps.
                Dim runningSlowly = pending >= target + target
                If pending > TimeSpan.FromTicks(target.Ticks * 5) Then pending = TimeSpan.FromTicks(target.Ticks * 5)
                Do While pending >= target AndAlso Not m_exitRequested
                    pending -= target
                    totalTime += target
                    Update(New GameTime(totalTime, target, runningSlowly))
                Loop
                If Not m_exitRequested Then Draw(New GameTime(totalTime, target, runningSlowly))
            Loop
            UnloadContent()
            RaiseEvent Exiting(Me, EventArgs.Empty)
            Dispose()
        End Sub

        ''' <summary>Ends the game loop after the current frame.</summary>
        Public Sub [Exit]()
            m_exitRequested = True
        End Sub

        ''' <summary>Initialises the components not yet initialised, then loads content.</summary>
        Protected Overridable Sub Initialize()
            Do While m_notYetInitialized.Count > 0
                Dim component = m_notYetInitialized(0)
                m_notYetInitialized.RemoveAt(0)
                component.Initialize()
            Loop
            m_initialized = True
            If GraphicsDevice IsNot Nothing Then LoadContent()
        End Sub

        Protected Overridable Sub LoadContent()
        End Sub

        Protected Overridable Sub UnloadContent()
        End Sub

        ''' <summary>Updates the enabled components in UpdateOrder.</summary>
        Protected Overridable Sub Update(gameTime As GameTime)
            For Each component In m_components.OfType(Of GameComponent)().OrderBy(Function(c) c.UpdateOrder).ToList()
                If component.Enabled Then component.Update(gameTime)
            Next
        End Sub

        ''' <summary>Draws the visible drawable components in DrawOrder.</summary>
        Protected Overridable Sub Draw(gameTime As GameTime)
            For Each component In m_components.OfType(Of DrawableGameComponent)().OrderBy(Function(c) c.DrawOrder).ToList()
                If component.Visible Then component.Draw(gameTime)
            Next
        End Sub

        ''' <summary>Releases the content, the device and the window, then raises Disposed.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If m_isDisposed Then Return
            m_isDisposed = True
            For Each component In m_components.OfType(Of IDisposable)().ToList()
                component.Dispose()
            Next
            If m_content IsNot Nothing Then m_content.Dispose()
            If m_graphicsManager IsNot Nothing Then m_graphicsManager.Dispose()
            If Not m_form.IsDisposed Then m_form.Dispose()
            RaiseEvent Disposed(Me, EventArgs.Empty)
        End Sub

    End Class

    ''' <summary>The WinForms form behind GameWindow.</summary>
    Friend Class GameForm
        Inherits Form

        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedSingle
            MaximizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            KeyPreview = True
            ClientSize = New Drawing.Size(800, 480)
        End Sub
    End Class

    Public Class GameWindow
        Private ReadOnly m_form As Form

        Friend Sub New(form As Form)
            m_form = form
        End Sub

        Friend ReadOnly Property Form As Form
            Get
                Return m_form
            End Get
        End Property

        ''' <summary>The handle of the game's form.</summary>
        Public ReadOnly Property Handle As IntPtr
            Get
                Return m_form.Handle
            End Get
        End Property
    End Class

    Public Class GameTime
        Public Sub New()
        End Sub

        Public Sub New(totalGameTime As TimeSpan, elapsedGameTime As TimeSpan, isRunningSlowly As Boolean)
            m_totalGameTime = totalGameTime
            m_elapsedGameTime = elapsedGameTime
            m_isRunningSlowly = isRunningSlowly
        End Sub

        Private ReadOnly m_totalGameTime As TimeSpan
        Private ReadOnly m_elapsedGameTime As TimeSpan
        Private ReadOnly m_isRunningSlowly As Boolean

        Public ReadOnly Property TotalGameTime As TimeSpan
            Get
                Return m_totalGameTime
            End Get
        End Property

        Public ReadOnly Property ElapsedGameTime As TimeSpan
            Get
                Return m_elapsedGameTime
            End Get
        End Property

        ''' <summary>True when the loop had to run more than one update to catch up.</summary>
        Public ReadOnly Property IsRunningSlowly As Boolean
            Get
                Return m_isRunningSlowly
            End Get
        End Property
    End Class

    Public Interface IGameComponent
        Sub Initialize()
    End Interface

    Public Class GameComponent
        Implements IGameComponent

        Private ReadOnly m_game As Game

        Public Sub New(game As Game)
            m_game = game
        End Sub

        Public ReadOnly Property Game As Game
            Get
                Return m_game
            End Get
        End Property

        Public Property Enabled As Boolean = True
        Public Property UpdateOrder As Integer

        Public Overridable Sub Initialize() Implements IGameComponent.Initialize
        End Sub

        Public Overridable Sub Update(gameTime As GameTime)
        End Sub
    End Class

    Public Class DrawableGameComponent
        Inherits GameComponent

        Public Sub New(game As Game)
            MyBase.New(game)
        End Sub

        Public Property Visible As Boolean = True
        Public Property DrawOrder As Integer

        Public Overridable Sub Draw(gameTime As GameTime)
        End Sub
    End Class

    ''' <summary>
    ''' The game's components. A component added before the game is initialised is initialised by
    ''' Game.Initialize, one added later at once.
    ''' </summary>
    Public NotInheritable Class GameComponentCollection
        Inherits Collection(Of IGameComponent)

        Private ReadOnly m_game As Game

        Friend Sub New(game As Game)
            m_game = game
        End Sub

        ''' <summary>
        ''' Only insertion is checked and queued here. SetItem is not overridden, so assigning
        ''' through the indexer replaces a component with no Nothing or duplicate check and does not
        ''' initialise it. XNA's collection throws NotSupportedException on set.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As IGameComponent)
            If item Is Nothing Then Throw New ArgumentNullException("item")
            If Contains(item) Then Throw New ArgumentException("The component is already in the collection.")
            MyBase.InsertItem(index, item)
            If m_game.m_initialized Then
                item.Initialize()
            Else
                m_game.m_notYetInitialized.Add(item)
            End If
        End Sub

        ''' <summary>
        ''' Only RemoveItem drops a component from the pending list. ClearItems is not overridden,
        ''' so components cleared before Game.Initialize are still initialised by it. XNA's
        ''' collection reports each cleared component as removed, and XNA's Game then stops tracking
        ''' it.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            m_game.m_notYetInitialized.Remove(Me(index))
            MyBase.RemoveItem(index)
        End Sub
    End Class

    ''' <summary>A registry of services by type.</summary>
    Public Class GameServiceContainer
        Implements IServiceProvider

        Private ReadOnly m_services As New Dictionary(Of Type, Object)

        Public Sub AddService(type As Type, provider As Object)
            If type Is Nothing Then Throw New ArgumentNullException("type")
            If provider Is Nothing Then Throw New ArgumentNullException("provider")
            If m_services.ContainsKey(type) Then Throw New ArgumentException("A service of this type is already present.")
            ' This stub does not check that provider is an instance of type. XNA's AddService
            ' throws ArgumentException when it is not.
            m_services.Add(type, provider)
        End Sub

        ''' <summary>The service registered under the type, or Nothing.</summary>
        Public Function GetService(type As Type) As Object Implements IServiceProvider.GetService
            If type Is Nothing Then Throw New ArgumentNullException("type")
            Dim provider As Object = Nothing
            m_services.TryGetValue(type, provider)
            Return provider
        End Function
    End Class

End Namespace
