' A text style holding a font, text colour, background texture and effect. Font and TextColor
' raise PropertyChanged with their own name on every set, even when the value is unchanged.
' Background and TextEffect raise nothing. Both constructors default to white text and load
' "HudFont.xnb" from the UI assembly's embedded resources.
Imports Microsoft.Xna
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.UI.Metadata
Imports System.ComponentModel
Imports System.Xml.Serialization, System.Xml
Imports Ixteria.UI.Effects

Namespace Styles
Public Class TextStyle
    Inherits Style
    Implements INotifyPropertyChanged

    Public Property Background As Texture2DObject
    Public Property TextEffect As Ixteria.UI.Effects.WpfEffectBase

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' XamlAware marks Font as stored through SpriteFontConverter instead of as plain text.
    ''' </summary>
    <XamlAware(IsPlainType:=False, Initializer:=GetType(Metadata.SpriteFontConverter))>
    Public Property Font As SpriteFont
        Get
            Return m_Font
        End Get
        Set(value As SpriteFont)
            m_Font = value
            OnPropertyChanged("Font")
        End Set
    End Property


    ''' <summary>
    ''' XamlAware marks TextColor as stored through ColorConverter instead of as plain text.
    ''' </summary>
    <XamlAware(IsPlainType:=False, Initializer:=GetType(Metadata.ColorConverter))>
    Public Property TextColor As Color
        Get
            Return m_TextColor
        End Get
        Set(value As Color)
            m_TextColor = value
            OnPropertyChanged("TextColor")
        End Set
    End Property
    Private m_Font As SpriteFont
    Private m_TextColor As Color
    Sub New()
        TextColor = Color.White
        ' Setting through the property raises PropertyChanged, though no handler can be attached
        ' yet during construction.
        Font = _ResourceContentManager.Load(Of SpriteFont)("HudFont.xnb")
    End Sub
    Sub New(g As Microsoft.Xna.Framework.Game)
        MyBase.New(g)
        TextColor = Color.White
        Font = _ResourceContentManager.Load(Of SpriteFont)("HudFont.xnb")
    End Sub
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
