' A style is a named bag of properties keyed by string, backed by a SerializableDictionary so it
' can round-trip through XmlSerializer. Subclasses call the base Load and then read typed values
' out of the bag through the default Item indexer. Game must be set before _ResourceContentManager
' is used, since it reads Game.Services.
Imports Ixteria.Foundation.Collections
Imports Ixteria.Resources.ContentManagers
Imports System.Runtime.Serialization, System.Xml.Serialization, System.Xml, System.Text
Imports Ixteria.Core
Imports Ixteria.Foundation
Imports Ixteria.Graphics
Imports Ixteria.UI.Controls
Imports Ixteria.Resources

Namespace Styles

''' <summary>
'''  提供Style基类，无默认功能
''' </summary>
<XmlRoot("Style")>
Public Class Style
    Public Name As String

    ''' <summary>
    ''' Starts empty. Load replaces the whole dictionary instead of merging into it.
    ''' </summary>
    Public Propertys As Dictionary(Of String, Object) = New SerializableDictionary(Of String, Object)
    Protected Game As Microsoft.Xna.Framework.Game

    Protected ReadOnly Property _ResourceContentManager As Ixteria.Resources.ContentManagers.ResourceStreamContentManager
        Get
            ' Each access builds a new manager over resources embedded in the assembly that
            ' defines UIElementBase, using that assembly's name.
            Return New Ixteria.Resources.ContentManagers.ResourceStreamContentManager(Game.Services, GetType(Ixteria.UI.Controls.UIElementBase).Assembly.GetName().Name, GetType(Ixteria.UI.Controls.UIElementBase).Assembly)
        End Get
    End Property
    Sub New()

    End Sub
    Sub New(reader As Xml.XmlReader)
        Me.New()
        ' Load is Overridable, so a subclass override runs here, before the subclass constructor
        ' body and with Game still Nothing.
        Load(reader)
    End Sub

    Sub New(g As Microsoft.Xna.Framework.Game)
        Me.New()
        Me.Game = g
    End Sub

    Sub New(StyleName As String, g As Microsoft.Xna.Framework.Game)
        Me.New()
        Me.Name = StyleName
        Me.Game = g
    End Sub

    Protected Overridable Sub Load(xml As XmlReader)
        Dim ser As New XmlSerializer(GetType(SerializableDictionary(Of String, Object)))
        ' Only a SerializableDictionary(Of String, Object) can be deserialized, because the
        ' serializer needs concrete key and value types.
        Dim loaded = TryCast(ser.Deserialize(xml), SerializableDictionary(Of String, Object)) '因为Serializable要求特定键和值类型，必须使用显式类型定义
        ' A result that is not that dictionary type leaves the current bag unchanged.
        If loaded IsNot Nothing Then Propertys = loaded
    End Sub

    Overridable Function Save() As StringBuilder
        Dim ser As XmlSerializer
        Dim sb As New StringBuilder
        Dim xw As XmlWriter = XmlWriter.Create(sb)
        ' The serializer is built for the dictionary's runtime type, so the output matches what
        ' Load expects.
        ser = New XmlSerializer(Propertys.[GetType]())
        ser.Serialize(xw, Propertys)
        Return sb
    End Function

#Region "Use style like XDocument"
    ''' <summary>
    '''  Gets Or sets the Property.
    ''' </summary>
    ''' <param name="name">Name of the property.</param>
    ''' <returns>Object in that name. If it is not exists,return Nothing.</returns>
    Default Public Property Item(name As String) As Object
        Get
            ' A missing name gives Nothing instead of throwing.
            If Propertys.ContainsKey(name) Then Return Propertys(name)
            Return Nothing
        End Get
        Set
            ' Setting adds a new key or overwrites an existing one, so duplicate names never
            ' throw.
            If Propertys.ContainsKey(name) Then
                Propertys(name) = value
            Else
                Propertys.Add(name, value)
            End If
        End Set
    End Property

#End Region

End Class
End Namespace
