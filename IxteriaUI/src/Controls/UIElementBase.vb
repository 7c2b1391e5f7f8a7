Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input
Imports Ixteria.Core.Services
Imports Ixteria.Foundation.CompoentModel
Imports Ixteria.Foundation.Messaging
Imports Ixteria.Resources.ContentManagers
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.UI.Animation
Imports Ixteria.UI.Effects
Imports Ixteria.UI.Input
Imports Ixteria.UI.Metadata

Namespace Controls
    ''' <summary>
    ''' Root of every control: placement relative to the parent, look, animations, the element
    ''' tree, and the input messages the game hands to each registered element.
    ''' </summary>
    Public MustInherit Class UIElementBase
        Implements IMessageFilter, IAnimatable, IDisposable

#Region "Events"

        Public Event MouseEnter As MouseEventHandler
        Public Event MouseLeave As MouseEventHandler
        Public Event MouseMove As MouseEventHandler
        Public Event MouseLeftButtonDown As MouseEventHandler
        Public Event MouseLeftButtonUp As MouseEventHandler
        Public Event MouseRightButtonDown As MouseEventHandler
        Public Event MouseRightButtonUp As MouseEventHandler
        Public Event MouseWheel As MouseWheelEventHandler
        Public Event KeyDown As KeyboardEventHandler
        Public Event KeyUp As KeyboardEventHandler
        ''' <summary>
        ''' Raised when Location or Size changes.
        ''' </summary>
        Public Event BoundsChange As EventHandler
        Public Event AnimationBegin(sender As Object, e As EventArgs(Of AnimationBase)) Implements IAnimatable.AnimationBegin
        Public Event AnimationEnd(sender As Object, e As EventArgs(Of AnimationBase)) Implements IAnimatable.AnimationEnd

#End Region

#Region "Fields"

        Protected _Size As Vector2
        Protected _Animations As New List(Of AnimationBase)
        Private _Location As Vector2
        Private _Parent As UIElementBase
        Private _Children As New List(Of UIElementBase)
        Private _DrawBounds As Rectangle
        Private _IsActive As Boolean = True
        Private _ResourceContentManager As ResourceStreamContentManager
        Private m_initialized As Boolean
        Private m_isMouseOver As Boolean
        Private m_disposed As Boolean
        ''' <summary>
        ''' The element that took the last left click, and that click's message, which every
        ''' element under the pointer is handed in turn.
        ''' </summary>
        Private Shared s_focused As UIElementBase
        Private Shared s_lastClick As Message

#End Region

#Region "Constructors"

        ''' <summary>
        ''' An element without a parent, for example the root of a XAML tree.
        ''' </summary>
        Public Sub New(g As Game)
            Me.Name = NameOrNew("")
            Me.Game = g
            Register()
        End Sub

        ''' <summary>
        ''' Joins the parent's Children and takes its Game, Frame and Dispatcher. Parent may be
        ''' Nothing; a Page sets those itself, and starts inactive until its frame shows it, so
        ''' the pages loaded but not shown take no input.
        ''' </summary>
        Public Sub New(Name As String, Parent As UIElementBase)
            Me.Name = NameOrNew(Name)
            If Parent IsNot Nothing Then
                Me.Game = Parent.Game
                Me.Frame = Parent.Frame
                Me.Dispatcher = Parent.Dispatcher
                Me.Parent = Parent
                Register()
            Else
                _IsActive = False
            End If
        End Sub

        ''' <summary>
        ''' A top-level element owned by a frame, which may be Nothing.
        ''' </summary>
        Public Sub New(Name As String, frame As Compoents.Frame)
            Me.Name = NameOrNew(Name)
            If frame IsNot Nothing Then
                Me.Game = frame.Game
                Me.Frame = frame
                Me.Dispatcher = frame.Dispatcher
                Register()
            End If
        End Sub

        ''' <summary>
        ''' An empty name becomes the type's name, "_" and a new Guid's text, as the controls name an
        ''' unnamed instance, so every element has its own name.
        ''' </summary>
        Private Function NameOrNew(Name As String) As String
            If Name <> "" Then Return Name
            Return Me.GetType().Name & "_" & Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid().ToByteArray())
        End Function

        ''' <summary>
        ''' Puts this element among the game's message receivers, so input reaches WndProc.
        ''' </summary>
        Private Sub Register()
            If SafeNativeMethods IsNot Nothing Then SafeNativeMethods.RegisterWindowClass(Me)
        End Sub

#End Region

#Region "Tree"

        <XamlAware(IsPlainType:=True)>
        Public Property Name As String

        ''' <summary>
        ''' Setting the parent moves this element from the old parent's Children to the new one's.
        ''' </summary>
        Public Property Parent As UIElementBase
            Get
                Return _Parent
            End Get
            Set(value As UIElementBase)
                If value IsNot _Parent Then
                    If _Parent IsNot Nothing Then _Parent._Children.Remove(Me)
                    _Parent = value
                    If value IsNot Nothing Then value._Children.Add(Me)
                End If
            End Set
        End Property

        Public ReadOnly Property Children As List(Of UIElementBase)
            Get
                Return _Children
            End Get
        End Property

        Public Property Game As Microsoft.Xna.Framework.Game

        Public Property Frame As Compoents.Frame

        Public Property Dispatcher As Threading.Dispatcher

        Protected ReadOnly Property SafeNativeMethods As ISafeNativeMethods
            Get
                If Game Is Nothing Then Return Nothing
                Return Game.Services.GetService(GetType(ISafeNativeMethods))
            End Get
        End Property

        ''' <summary>
        ''' Content embedded in this assembly (skin.xnb and the like), rooted at the assembly name.
        ''' </summary>
        Protected ReadOnly Property ResourceContentManager As ResourceStreamContentManager
            Get
                If _ResourceContentManager Is Nothing Then
                    Dim asm = GetType(UIElementBase).Assembly
                    _ResourceContentManager = New ResourceStreamContentManager(Game.Services, asm.GetName().Name, asm)
                End If
                Return _ResourceContentManager
            End Get
        End Property

        ''' <summary>
        ''' The first element, this one included, whose Name matches; Nothing if none does.
        ''' </summary>
        Public Function FindControl(Name As String) As UIElementBase
            If Me.Name = Name Then Return Me
            For Each child In Children
                Dim found = child.FindControl(Name)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Every element of the tree, this one included, that is of the type typ.
        ''' </summary>
        Public Function FindControl(typ As Type) As List(Of UIElementBase)
            Dim found As New List(Of UIElementBase)
            If typ.IsInstanceOfType(Me) Then found.Add(Me)
            For Each child In Children
                found.AddRange(child.FindControl(typ))
            Next
            Return found
        End Function

        ''' <summary>
        ''' True when obj is this element or lies below it.
        ''' </summary>
        Public Function IsSubControl(obj As UIElementBase) As Boolean
            If obj Is Me Then Return True
            Return Children.Any(Function(child) child.IsSubControl(obj))
        End Function

#End Region

#Region "Layout and look"

        <XamlAware(IsPlainType:=True)>
        Public Property Visible As Boolean = True

        ''' <summary>
        ''' Gates input only; a disabled element still updates and draws.
        ''' </summary>
        <XamlAware(IsPlainType:=True)>
        Public Property Enable As Boolean = True

        ''' <summary>
        ''' An element is active only while its parent is.
        ''' </summary>
        Public Property IsActive As Boolean
            Get
                Return _IsActive AndAlso (Parent Is Nothing OrElse Parent.IsActive)
            End Get
            Set(value As Boolean)
                _IsActive = value
            End Set
        End Property

        <XamlAware(IsPlainType:=True)>
        Public Property ZIndex As Single

        ''' <summary>
        ''' Position relative to the parent.
        ''' </summary>
        <XamlAware(IsPlainType:=False, Initializer:=GetType(Vector2Converter))>
        Public Property Location As Vector2
            Get
                Return _Location
            End Get
            Set(value As Vector2)
                If _Location <> value Then
                    _Location = value
                    RaiseEvent BoundsChange(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        <XamlAware(IsPlainType:=False, Initializer:=GetType(Vector2Converter))>
        Public Overridable Property Size As Vector2
            Get
                Return _Size
            End Get
            Set(value As Vector2)
                If _Size <> value Then
                    _Size = value
                    RaiseEvent BoundsChange(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Location summed up the parent chain, with this element's Size.
        ''' </summary>
        Public ReadOnly Property AbsoluteBounds As Rectangle
            Get
                Dim p As Vector2 = AbsoluteLocation
                Return New Rectangle(CInt(p.X), CInt(p.Y), CInt(Size.X), CInt(Size.Y))
            End Get
        End Property

        Private ReadOnly Property AbsoluteLocation As Vector2
            Get
                If Parent Is Nothing Then Return Location
                Return Parent.AbsoluteLocation + Location
            End Get
        End Property

        Public Property IsUseDrawBounds As Boolean = True

        ''' <summary>
        ''' The rectangle drawn into: the one assigned (ContentControl gives its content one) while
        ''' IsUseDrawBounds is set and it is not empty, otherwise AbsoluteBounds.
        ''' </summary>
        Public Property DrawBounds As Rectangle
            Get
                If IsUseDrawBounds AndAlso _DrawBounds <> Rectangle.Empty Then Return _DrawBounds
                Return AbsoluteBounds
            End Get
            Set(value As Rectangle)
                _DrawBounds = value
            End Set
        End Property

        <XamlAware(IsPlainType:=True)>
        Public Property Rotation As Single

        Public ReadOnly Property AbsoluteRotation As Single
            Get
                If Parent Is Nothing Then Return Rotation
                Return Parent.AbsoluteRotation + Rotation
            End Get
        End Property

        <XamlAware(IsPlainType:=False, Initializer:=GetType(Vector2Converter))>
        Public Property Orgin As Vector2

        Public Property SpriteEffect As SpriteEffects = SpriteEffects.None

        <XamlAware(IsPlainType:=True)>
        Public Property Opacity As Single = 1.0F

        <XamlAware(IsPlainType:=False, Initializer:=GetType(Texture2DObjectConverter))>
        Public Property Background As Texture2DObject

        Public Property Effect As WpfEffectBase

        ''' <summary>
        ''' The base element has no layout of its own; containers override this.
        ''' </summary>
        Public Overridable Sub UpdateLayout()
        End Sub

#End Region

#Region "Animation"

        Public Property Animations As List(Of AnimationBase) Implements IAnimatable.Animations
            Get
                Return _Animations
            End Get
            Set(value As List(Of AnimationBase))
                _Animations = value
            End Set
        End Property

        ''' <summary>
        ''' True when no animation of this element is still running.
        ''' </summary>
        Public ReadOnly Property AnimationCompeleted As Boolean
            Get
                Return _Animations Is Nothing OrElse Not _Animations.Exists(Function(item) Not item.IsFinished)
            End Get
        End Property

        Public Sub OnAnimationBegin(sender As Object, e As EventArgs(Of AnimationBase)) Implements IAnimatable.OnAnimationBegin
            RaiseEvent AnimationBegin(sender, e)
        End Sub

        Public Sub OnAnimationEnd(sender As Object, e As EventArgs(Of AnimationBase)) Implements IAnimatable.OnAnimationEnd
            RaiseEvent AnimationEnd(sender, e)
        End Sub

#End Region

#Region "Life cycle"

        ''' <summary>
        ''' Runs once, before the first Update or Draw, after the element has been built and its
        ''' XAML applied.
        ''' </summary>
        Protected Overridable Sub Initialize()
        End Sub

        Private Sub EnsureInitialized()
            If Not m_initialized Then
                m_initialized = True
                Initialize()
            End If
        End Sub

        ''' <summary>
        ''' Steps this element's animations and its effect's. Children are updated by their
        ''' containers.
        ''' </summary>
        Public Overridable Sub Update(gameTime As GameTime)
            EnsureInitialized()
            If _Animations IsNot Nothing Then
                For Each item In _Animations.ToList()
                    item.Updata(gameTime)
                Next
            End If
            If Effect IsNot Nothing Then Effect.UpdataParameters(gameTime)
        End Sub

        ''' <summary>
        ''' Draws nothing itself; each control draws its own look and its children.
        ''' </summary>
        Public Overridable Sub Draw(SpriteBatch As SpriteBatch)
            EnsureInitialized()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Leaves the game's message receivers and the parent's Children; the focus passes to the
        ''' parent.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not m_disposed AndAlso disposing Then
                If SafeNativeMethods IsNot Nothing Then SafeNativeMethods.UnRegisterWindowClass(Me)
                If s_focused Is Me Then s_focused = Parent
                Parent = Nothing
            End If
            m_disposed = True
        End Sub

#End Region

#Region "Messages"

        ''' <summary>
        ''' Turns an input message into this element's events: mouse messages when the pointer is
        ''' over it, key messages when it has the focus. The game tries the deepest elements first;
        ''' returning e.Handled lets an unhandled message go on to the elements below, such as the
        ''' parent.
        ''' </summary>
        Public Overridable Function WndProc(ByRef m As Message) As Boolean Implements IMessageFilter.WndProc
            If Not IsActive OrElse Not IsInputEnabled() Then Return False
            Dim cpi = TryCast(m.LParm, IChangedPropertyInf(Of Object))
            Dim inside As Boolean = AbsoluteBounds.Contains(m.Pt)
            Select Case m.Message
                Case MessageType.WM_KEYDOWN, MessageType.WM_KEYUP
                    If Not TakesKeys(inside) Then Return False
                    Dim k As New KeyboradInputEventArgs(m.Message, Keyboard.GetState(), cpi)
                    Dim keys = If(cpi IsNot Nothing, TryCast(cpi.NewValue, Keys()), Nothing)
                    If keys IsNot Nothing AndAlso keys.Length > 0 Then k.KeyValue = keys(0)
                    If m.Message = MessageType.WM_KEYDOWN Then
                        RaiseEvent KeyDown(Me, k)
                    Else
                        RaiseEvent KeyUp(Me, k)
                    End If
                    Return k.Handled
                Case MessageType.WM_MOUSEMOVE, MessageType.WM_LBUTTONDOWN, MessageType.WM_LBUTTONUP,
                     MessageType.WM_RBUTTONDOWN, MessageType.WM_RBUTTONUP, MessageType.WM_MOUSEWHEEL
                    Dim e As New MouseInputEventArgs(m.Message, Mouse.GetState(), cpi) With {.Location = m.Pt}
                    If m.Message = MessageType.WM_MOUSEMOVE AndAlso inside <> m_isMouseOver Then
                        m_isMouseOver = inside
                        If inside Then
                            RaiseEvent MouseEnter(Me, e)
                        Else
                            RaiseEvent MouseLeave(Me, e)
                        End If
                    End If
                    If Not inside Then Return False
                    Select Case m.Message
                        Case MessageType.WM_MOUSEMOVE
                            RaiseEvent MouseMove(Me, e)
                        Case MessageType.WM_LBUTTONDOWN
                            ' The first element to get the click, the deepest under the pointer,
                            ' takes the focus.
                            If s_lastClick IsNot m Then
                                s_lastClick = m
                                s_focused = Me
                            End If
                            RaiseEvent MouseLeftButtonDown(Me, e)
                        Case MessageType.WM_LBUTTONUP
                            RaiseEvent MouseLeftButtonUp(Me, e)
                        Case MessageType.WM_RBUTTONDOWN
                            RaiseEvent MouseRightButtonDown(Me, e)
                        Case MessageType.WM_RBUTTONUP
                            RaiseEvent MouseRightButtonUp(Me, e)
                        Case MessageType.WM_MOUSEWHEEL
                            If cpi IsNot Nothing Then e.MouseWheelDelta = CInt(cpi.NewValue)
                            RaiseEvent MouseWheel(Me, e)
                    End Select
                    Return e.Handled
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Keys go to the focused element and on up to its ancestors, while it is on an active
        ''' page; without one, to the elements under the pointer.
        ''' </summary>
        Private Function TakesKeys(inside As Boolean) As Boolean
            If s_focused Is Nothing OrElse Not s_focused.IsActive Then Return inside
            Return IsSubControl(s_focused)
        End Function

        ''' <summary>
        ''' Input reaches an element only while it and every element above it are visible and
        ''' enabled.
        ''' </summary>
        Private Function IsInputEnabled() As Boolean
            Return Visible AndAlso Enable AndAlso (Parent Is Nothing OrElse Parent.IsInputEnabled())
        End Function

        Public Overridable Function DispachMessage(ByRef m As Message) As Boolean Implements IMessageFilter.DispachMessage
            Return True
        End Function

        Public Overridable Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Return True
        End Function

        Public Overridable Function TranslateMessage(ByRef m As Message) As Boolean Implements IMessageFilter.TranslateMessage
            Return True
        End Function

#End Region

    End Class
End Namespace
