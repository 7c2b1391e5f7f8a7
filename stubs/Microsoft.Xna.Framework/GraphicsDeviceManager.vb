' Stand-in for the XNA Framework 4 (Microsoft.Xna.Framework.GraphicsDeviceManager): creates the plain
' GraphicsDevice of the game and sizes the game window after the preferred back buffer.
Imports System.Windows.Forms
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework

    ''' <summary>What the content manager asks the services for to reach the device.</summary>
    Friend Interface IGraphicsDeviceService
        ReadOnly Property GraphicsDevice As GraphicsDevice
    End Interface

    Public Class GraphicsDeviceManager
        Implements IGraphicsDeviceService, IDisposable

        Private ReadOnly m_game As Game
        Private m_device As GraphicsDevice

        ''' <summary>Registers itself as the game's graphics device service.</summary>
        Public Sub New(game As Game)
            If game Is Nothing Then Throw New ArgumentNullException("game")
            If game.m_graphicsManager IsNot Nothing Then Throw New ArgumentException("The game already has a graphics device manager.")
            m_game = game
            game.m_graphicsManager = Me
            game.Services.AddService(GetType(IGraphicsDeviceService), Me)
        End Sub

        Public Property PreferredBackBufferWidth As Integer = 800
        Public Property PreferredBackBufferHeight As Integer = 480
        Public Property PreferMultiSampling As Boolean
        Public Property IsFullScreen As Boolean
        Public Property GraphicsProfile As GraphicsProfile = GraphicsProfile.Reach

        Friend ReadOnly Property GraphicsDevice As GraphicsDevice Implements IGraphicsDeviceService.GraphicsDevice
            Get
                Return m_device
            End Get
        End Property

        ''' <summary>Creates the device, or resizes it and the window to the preferred settings.</summary>
        Public Sub ApplyChanges()
            If m_device Is Nothing Then
                CreateDevice()
            Else
                m_device.SetBackBufferSize(PreferredBackBufferWidth, PreferredBackBufferHeight)
                SizeWindow()
            End If
        End Sub

        Friend Sub CreateDevice()
            If m_device IsNot Nothing Then Return
            m_device = New GraphicsDevice(PreferredBackBufferWidth, PreferredBackBufferHeight)
            SizeWindow()
        End Sub

        Private Sub SizeWindow()
            Dim form = m_game.Window.Form
            If IsFullScreen Then
                form.FormBorderStyle = FormBorderStyle.None
                form.WindowState = FormWindowState.Maximized
            Else
                form.WindowState = FormWindowState.Normal
                form.FormBorderStyle = FormBorderStyle.FixedSingle
                form.ClientSize = New Drawing.Size(PreferredBackBufferWidth, PreferredBackBufferHeight)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_device IsNot Nothing Then m_device.Dispose()
        End Sub

    End Class

End Namespace
