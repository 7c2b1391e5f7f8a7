' Hosts one Page at a time in the game loop. As a drawable game component it passes Update and
' Draw to the current Page, and Navigation swaps that Page in, sizes it to the back buffer and
' tells it which page it replaced. The constructor adds the frame to the game's components,
' registers it through the ISafeNativeMethods service, starts a Dispatcher and creates the
' SpriteBatch that each Draw hands to the page. Window messages sent to WndProc go to that
' Dispatcher. FindControl, IsSubControl and GetLevel need a page to have been navigated to first.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Foundation
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Core.Services
Imports Ixteria.UI.Controls
Imports Ixteria.UI.Threading
Imports Ixteria.UI.Navigation

Namespace Compoents
Public Class Frame
    Inherits Microsoft.Xna.Framework.DrawableGameComponent
    Implements IMessageFilter

    Private _Content As Page
    Public Property Content As Controls.Page
        Get
            Return _Content
        End Get
        Set(ByVal value As Controls.Page)
            _Content = value
        End Set
    End Property

    Private _Dispatcher As Dispatcher
    Public Property Dispatcher As Threading.Dispatcher
        Get
            Return _Dispatcher
        End Get
        Set(ByVal value As Threading.Dispatcher)
            _Dispatcher = value
        End Set
    End Property


    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private m_graphics As GraphicsDeviceManager


    Private _SpriteBatch As SpriteBatch
    Public Property SpriteBatch As SpriteBatch
        Get
            Return _SpriteBatch
        End Get
        Set(ByVal value As SpriteBatch)
            _SpriteBatch = value
        End Set
    End Property

    Private _Window As GameWindow
    Public Property Window As GameWindow
        Get
            Return _Window
        End Get
        Set(ByVal value As GameWindow)
            _Window = value
        End Set
    End Property

    ''' <summary>
    ''' Built anew on each read from every registered filter that is a UIElementBase belonging to
    ''' this frame; two such elements with the same Name make Dictionary.Add throw.
    ''' </summary>
    Public ReadOnly Property Controls As Dictionary(Of String, UIElementBase)
        Get
            Dim d As New Dictionary(Of String, UIElementBase)
            For Each o As IMessageFilter In SafeNativeMethods.Hwnds

                If TypeOf o Is UIElementBase Then
                    Dim u = DirectCast(o, UIElementBase)
                    If u.Frame Is Me Then
                        d.Add(u.Name, o)
                    End If
                End If
            Next
            Return d

        End Get
    End Property

    ''' <summary>
    ''' Looked up in the game's services on every access, so whatever is registered at that moment
    ''' is used.
    ''' </summary>
    Friend ReadOnly Property SafeNativeMethods As ISafeNativeMethods
        Get
            Return Game.Services.GetService(GetType(ISafeNativeMethods))
        End Get
    End Property

    Friend ReadOnly Property GameParameterService As IGameParameterService
        Get
            Return Game.Services.GetService(GetType(IGameParameterService))
        End Get
    End Property

    Sub New(ByVal g As Game)
        MyBase.new(g)
        ' Reads the service through Game, which is available once MyBase.New has run; the graphics
        ' manager is kept for sizing pages in Navigation.
        m_graphics = GameParameterService.Graphics

        ' Adding itself to the game's components is what gets Update and Draw called each frame.
        g.Components.Add(Me)


        SafeNativeMethods.RegisterWindowClass(Me)

        '加载窗体
        Window = g.Window
        Enabled = True
        Visible = True


        '加载窗体默认设置
        Dispatcher = New Dispatcher(g)
        Dispatcher.Run()

        SpriteBatch = New SpriteBatch(g.GraphicsDevice)

    End Sub

    ''' <summary>
    ''' 搜索是否包含一个指定的对象 （递归搜索）
    ''' </summary>
    ''' <param name="Name">对象名称</param>
    ''' <returns></returns>
    Public Function FindControl(ByVal Name As String) As UIElementBase
        Return Content.FindControl(Name)
    End Function

    ''' <summary>
    ''' 搜索是否包含某种类型的对象 （递归搜索）
    ''' </summary>
    ''' <param name="typ">类型</param>
    ''' <returns></returns>
    Public Function FindControl(ByVal typ As Type) As List(Of UIElementBase)
        Return Content.FindControl(typ)
    End Function

    ''' <summary>
    ''' 检查控件是否在 Desktop 的 ui树上
    ''' </summary>
    ''' <param name="obj">控件</param>
    ''' <returns></returns>
    Public Function IsSubControl(ByVal obj As UIElementBase) As Boolean
        Return Content.IsSubControl(obj)
    End Function

    ''' <summary>
    ''' 获取控件的层级
    ''' </summary>
    ''' <param name="ctrl"></param>
    ''' <returns></returns>
    Public Function GetLevel(ByVal ctrl As UIElementBase) As Integer
        ' Counts links from ctrl up to Content: Content itself is level 1 and a grandchild of
        ' Content is level 3; a control outside the tree gives -1.
        If IsSubControl(ctrl) Then
            Dim i As Integer = 1
            While Not ctrl Is Content
                ctrl = ctrl.Parent
                i += 1
            End While
            Return i
        Else
            Return -1
        End If
    End Function

    Public Sub Navigation(ByVal page As Page)
        Navigation(page, New NavigationContext)
    End Sub

    Public Sub Navigation(ByVal page As Page, ByVal e As NavigationContext)


        ' A page shown again is registered already; registering it twice would hand it every
        ' input message twice.
        If Not SafeNativeMethods.Hwnds.Contains(page) Then SafeNativeMethods.RegisterWindowClass(page)


        ' The old page is kept before Content is replaced so it can be deactivated and passed to
        ' OnNavigatedTo; on the first navigation it is Nothing.
        Dim previous As Page = Content
        Content = page
        page.Frame = Me
        ' Each page gets the graphics manager's preferred back-buffer size as it stands at
        ' navigation time.
        page.Size = New Vector2(m_graphics.PreferredBackBufferWidth, m_graphics.PreferredBackBufferHeight)
        page.Visible = True
        page.IsActive = True
        If previous IsNot Nothing Then
            previous.IsActive = False
        End If
        page.OnNavigatedTo(previous, e)
    End Sub


    Public Overrides Sub Update(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        If Content IsNot Nothing Then
            Content.Update(gameTime)
        End If
        MyBase.Update(gameTime)
    End Sub

    Public Overrides Sub Draw(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        If Content IsNot Nothing Then
            ' The page draws with the frame's shared SpriteBatch and is not given gameTime.
            Content.Draw(SpriteBatch)
        End If
        MyBase.Draw(gameTime)
    End Sub

#Region "处理 Window 消息"
    ''' <summary>
    ''' Returns True without reading the message, as PreFilterMessage and TranslateMessage also do.
    ''' </summary>
    Public Function DispachMessage(ByRef m As Ixteria.Foundation.Messaging.Message) As Boolean Implements Ixteria.Foundation.Messaging.IMessageFilter.DispachMessage
        Return True
    End Function

    Public Function PreFilterMessage(ByRef m As Ixteria.Foundation.Messaging.Message) As Boolean Implements Ixteria.Foundation.Messaging.IMessageFilter.PreFilterMessage
        Return True
    End Function

    Public Function TranslateMessage(ByRef m As Ixteria.Foundation.Messaging.Message) As Boolean Implements Ixteria.Foundation.Messaging.IMessageFilter.TranslateMessage
        Return True
    End Function

    Public Function WndProc(ByRef m As Ixteria.Foundation.Messaging.Message) As Boolean Implements Ixteria.Foundation.Messaging.IMessageFilter.WndProc
        ' Only WndProc does work, passing the message by reference to the Dispatcher created in
        ' the constructor.
        Return DirectCast(Dispatcher, IMessageFilter).WndProc(m)
    End Function

#End Region

End Class
End Namespace
