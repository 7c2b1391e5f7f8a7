' Builds a screen as a Panel owned by a Frame, taking its Game, content manager and Dispatcher
' from that frame. Navigation runs in two steps: Navigation stores the target and context, calls
' OnNavigatedFrom, then disables the page and marks it pending. Update later hands the stored
' target to Frame.Navigation once no animation is unfinished. OnNavigatedTo clears the stored
' target and the pending flag, which re-enables the page. LoadFromGameDirectory builds a page by
' running a script whose file name names the type, and the path constructor loads a matching XAML
' layout from content when one exists.
Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Foundation.IO
Imports Ixteria.Resources.ContentManagers
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.Scripting.ScriptingHost
Imports Ixteria.UI.Animation
Imports Ixteria.UI.Compoents
Imports Ixteria.UI.Metadata
Imports Ixteria.UI.Navigation
Imports Ixteria.UI.Xaml

Namespace Controls
    ''' <summary>
    ''' Represents a page.
    ''' </summary>
    Public Class Page
        Inherits Panel

        ''' <summary>
        ''' Gets or sets the path.
        ''' </summary>
        ''' <value>The path.</value>
        Public Property Path As String

        ''' <summary>
        ''' Gets or sets the layout xaml.
        ''' </summary>
        ''' <value>The layout xaml.</value>
        Public Property LayoutXaml As String

        ''' <summary>
        ''' Gets or sets the content.
        ''' </summary>
        ''' <value>The content.</value>
        Private Property Content As BasicContentManager

        ''' <summary>
        ''' Target page and context saved by Navigation, read by Update when the page forwards the
        ''' navigation, and cleared by OnNavigatedTo.
        ''' </summary>
        Private Property NavigationParameter As Tuple(Of Page, NavigationContext)

        Private m_IsNavigationPending As Boolean = False

        ''' <summary>
        ''' Gets or sets a value indicating whether this instance is navigation pending.
        ''' </summary>
        ''' <value><c>true</c> if this instance is navigation pending; otherwise, <c>false</c>.</value>
        Public Property IsNavigationPending As Boolean
            Get
                Return m_IsNavigationPending
            End Get
            Set(newValue As Boolean)
                ' Only clearing the flag touches Enable: it undoes the Enable = False set by
                ' Navigation, while setting the flag to True leaves Enable as it is.
                If Not newValue Then
                    Enable = True
                End If
                m_IsNavigationPending = newValue
            End Set
        End Property

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Page" /> class.
        ''' </summary>
        ''' <param name="ownerFrame">The Frame.</param>
        Public Sub New(ownerFrame As Frame)
            MyBase.New("", Nothing)
            ' The type name plus the bytes of a new GUID gives each unnamed page its own Name.
            Me.Name = Me.GetType().Name + "_" + Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid().ToByteArray())
            Me.Frame = ownerFrame
            Me.Game = ownerFrame.Game
            ' ownerFrame is dereferenced here, so it must not be Nothing; layouts are later read
            ' through this game's content manager.
            Content = ownerFrame.Game.Content
            Me.Dispatcher = ownerFrame.Dispatcher
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Page" /> class.
        ''' </summary>
        ''' <param name="Name">The Name.</param>
        ''' <param name="ownerFrame">The Frame.</param>
        Public Sub New(Name As String, ownerFrame As Frame)
            MyBase.New(Name, Nothing)
            Me.Frame = ownerFrame
            Me.Game = ownerFrame.Game
            Content = ownerFrame.Game.Content
            Me.Dispatcher = ownerFrame.Dispatcher
        End Sub

        Public Sub New(Name As String, ownerFrame As Frame, filePath As String)
            Me.New(Name, ownerFrame)
            ' The chained constructor keeps the empty name, so a generated one replaces it here.
            If Name = "" Then
                Me.Name = Me.GetType().Name & "_" & Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid().ToByteArray())
            End If
            ' The path is lower-cased because InitializeCompoentsInternal compares it with a
            ' lower-cased content root and replaces a lower-case ".rb"; filePath must not be
            ' Nothing.
            Me.Path = filePath.ToLower
            ' This must run after the chained constructor, because layout loading needs the Game
            ' and Content it sets.
            Me.InitializeCompoentsInternal()
        End Sub

        Public Sub Navigation(targetPage As Page)
            Me.Navigation(targetPage, New NavigationContext)
        End Sub

        ''' <summary>
        ''' The target is stored before OnNavigatedFrom runs, and the page is disabled and marked
        ''' pending last, so Update forwards the navigation on a later frame once animations finish.
        ''' </summary>
        Public Sub Navigation(targetPage As Page, e As NavigationContext)
            NavigationParameter = New Tuple(Of Page, NavigationContext)(targetPage, e)
            Me.OnNavigatedFrom(targetPage, e)
            Enable = False
            IsNavigationPending = True
        End Sub

        ''' <summary>
        ''' The base version clears the stored target and the pending flag, and that re-enables the
        ''' page, so overrides should call it.
        ''' </summary>
        Public Overridable Sub OnNavigatedTo(previousPage As Page, e As NavigationContext)
            NavigationParameter = Nothing
            IsNavigationPending = False
        End Sub

        Public Overridable Sub OnNavigatedFrom(nextPage As Page, e As NavigationContext)
            ' By default the next page is marked not pending, which also re-enables it; nextPage
            ' must not be Nothing.
            nextPage.IsNavigationPending = False
        End Sub

        ''' <summary>
        ''' The script file's base name is used as the type name, so "pages/title.rb" runs
        ''' title.new("", F, P) with F bound to the frame and P to the path. The script's result is
        ''' returned as the page, and each error handler is wrapped and attached only when it is not
        ''' Nothing.
        ''' </summary>
        Public Shared Function LoadFromGameDirectory(ownerFrame As Frame, filePath As String, storage As GameDirectory, runtimeErrorHandler As EventHandler(Of RuntimeErrorEventArgs), compilerErrorEventHandler As EventHandler(Of CompilationErrorEventArgs)) As Page
            Dim typeName As String = System.IO.Path.GetFileNameWithoutExtension(filePath)
            Dim st As New ScriptTask(System.IO.Path.GetFileName(filePath), "")
            st.LoadAssembly(GetType(Page).Assembly)
            st.LoadAssembly(GetType(Dictionary(Of String, Texture2DObject)).Assembly)
            st.LoadAssembly(GetType(Texture2DObject).Assembly)
            st.LoadAssembly(GetType(System.Linq.Enumerable).Assembly)
            st.LoadAssembly(GetType(Texture2DObject).Assembly)
            st.LoadAssembly(GetType(SpriteSortMode).Assembly)
            st.LoadAssembly(GetType(Action(Of Integer)).Assembly)
            st.LoadAssembly(GetType(Math).Assembly)

            st.LoadAssembly(GetType(System.Speech.TTSWaveSpeaker).Assembly)

            If runtimeErrorHandler IsNot Nothing Then
                AddHandler st.OnRuntimeError, Sub(sender As Object, e As RuntimeErrorEventArgs) runtimeErrorHandler(sender, e)
            End If
            If compilerErrorEventHandler IsNot Nothing Then
                AddHandler st.OnCompilationError, Sub(sender As Object, e As CompilationErrorEventArgs) compilerErrorEventHandler(sender, e)
            End If
            ' Both handlers are attached before the script is loaded and executed.
            st.LoadScriptFromGameDirectory(filePath, storage)

            st.Execute(String.Format("{0}.new({1}, F, P)", typeName, """"""), {New MutableTuple(Of String, Object)("F", ownerFrame), New MutableTuple(Of String, Object)("P", filePath)})
            Return st.Result
        End Function

        Protected Overridable Sub InitializeCompoents()
        End Sub

        Protected Sub InitializeCompoentsInternal()
            ' The layout path swaps ".rb" for ".xaml". Both strings are lower-cased before the
            ' content root is matched, and Substring(1) drops the first character of what GetRight
            ' returns.
            Dim xamlPath As String = Me.Path.Replace(".rb", ".xaml")
            xamlPath = System.Extension.GetRight(xamlPath.ToLower, Game.Content.RootDirectory.ToLower).Substring(1)
            ' A layout is loaded only when the file exists and no LayoutXaml was set before.
            ' Existing children are cleared before the XAML fills the page, and
            ' InitializeCompoents runs in both cases afterwards.
            If Content.Exists(xamlPath) AndAlso Me.LayoutXaml = "" Then
                Me.LayoutXaml = Content.LoadAllText(xamlPath)
                Me.Children.Clear()
                Dim element As XElement = XElement.Parse(Me.LayoutXaml)
                XamlExtensions.LoadFromXaml(Me, element)
            End If
            Me.InitializeCompoents()
        End Sub

        Protected Overrides Sub Initialize()
            MyBase.Initialize()
        End Sub

        Public Overrides Sub Update(ByVal gameTime As GameTime)
            ' The navigation is forwarded only while the page is pending and no animation is
            ' unfinished, so exit animations play to the end first; And evaluates both conditions
            ' every frame.
            If Not (Animations.Contains(Function(item) Not item.IsFinished, Nothing)) And IsNavigationPending Then
                If NavigationParameter IsNot Nothing Then
                    Frame.Navigation(NavigationParameter.Item1, NavigationParameter.Item2)
                Else
                    ' This is reached when IsNavigationPending was set to True without a call to
                    ' Navigation storing a target.
                    Throw New ArgumentException("Invalid page to navagate to!")
                End If
            End If
            ' The base update runs afterwards, so the children still update on the frame the
            ' navigation is forwarded.
            MyBase.Update(gameTime)
        End Sub

        Public Overrides Sub Draw(ByVal SpriteBatch As SpriteBatch)
            MyBase.Draw(SpriteBatch)
        End Sub

    End Class
End Namespace
