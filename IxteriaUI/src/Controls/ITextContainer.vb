' Contract for elements that show text, exposing the string, its font, a text effect and a text
' rectangle.
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.UI.Effects
Imports Microsoft.Xna.Framework

Namespace Controls
    Public Interface ITextContainer
        Property [Text] As String

        Property Font As FontObject
        Property TextEffect As WpfEffectBase
        Property TextRectangle As Rectangle
    End Interface
End Namespace
