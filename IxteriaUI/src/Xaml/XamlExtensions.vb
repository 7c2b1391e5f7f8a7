' Lets an existing element load its content from XAML, delegating to XamlReader with the element's
' own game.
Imports System.Runtime.CompilerServices
Imports Ixteria.UI.Controls

Namespace Xaml
    Public Module XamlExtensions
        <Extension()> Public Function LoadFromXaml(ByVal [Me] As UIElementBase, ByVal xaml As Xml.Linq.XElement) As Boolean
            Return XamlReader.Load(xaml, [Me], [Me].Game)
        End Function
    End Module
End Namespace
