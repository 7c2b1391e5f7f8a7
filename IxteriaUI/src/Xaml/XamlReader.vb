' Builds UI elements from XAML markup by reflection. The string overload parses the markup, finds
' the type of the single top-level element among the assembly's exported types, and hands the new
' instance to the XElement overload. That overload sets public properties from XML attributes,
' creates child controls and property elements, recurses into them and finally calls UpdateLayout.
' Attributes reach only properties marked with XamlAwareAttribute, which store the text, convert
' it with Convert.ChangeType, or pass it through the converter type named by Initializer.
' LoadComplexProperty applies the same rules to non-control objects and also fills properties from
' nested elements.
Imports Microsoft.Xna.Framework
Imports Ixteria.UI.Controls
Imports System.Reflection
Imports Ixteria.UI.Metadata
Imports System.Xml.Linq

Namespace Xaml
    Public Class XamlReader
        ''' <summary>
        ''' The markup's outer element only wraps the content and its child elements must number
        ''' exactly one, so "&lt;Root&gt;&lt;Button/&gt;&lt;/Root&gt;" yields a Button, while zero
        ''' or two children throw.
        ''' </summary>
        Public Shared Function Load(ByVal xaml As String, ByVal g As Game) As Controls.UIElementBase
            Dim n As List(Of XElement) = (From c In XElement.Parse(xaml).Elements() Select c).ToList
            If n.Count <> 1 Then
                Throw New Exception("There should be one and only one root UIElement.")
            End If

            Dim rootName As XName = n.First.Name
            ' This lookup ignores case and scans every exported type of the UIElementBase
            ' assembly, with the first match winning; the chosen type needs a constructor taking
            ' the game.
            For Each t As Type In GetType(UIElementBase).Assembly.ExportedTypes
                If t.Name.ToLower = rootName.LocalName.ToLower Then
                    Dim obj As Object = Activator.CreateInstance(t, g)
                    XamlReader.Load(n.First, DirectCast(obj, UIElementBase), g)
                    Return obj
                End If
            Next
            Throw New Exception("The type of the root element is undefined.")
        End Function
        Public Shared Function Load(ByVal xaml As XElement, ByVal [Me] As UIElementBase, ByVal g As Game) As Boolean
            Dim nodes As List(Of XElement) = (From c In xaml.Elements() Select c).ToList

            Dim attrs As List(Of XAttribute) = (From a In xaml.Attributes Select a).ToList

            Dim properties() As PropertyInfo = [Me].GetType.GetProperties
            ' The predicate keeps properties whose XamlAwareAttribute has CanBeNull False; each of
            ' them needs an attribute of the same name, ignoring case, or the load throws naming
            ' the property in missing.
            Dim mandatory As List(Of PropertyInfo) = (From item In properties Where item.GetCustomAttributes(GetType(XamlAwareAttribute), True).Contains(Function(a As Object) (TypeOf (a) Is XamlAwareAttribute AndAlso DirectCast(a, XamlAwareAttribute).CanBeNull = False)) Select item).ToList
            Dim missing As PropertyInfo = Nothing
            If mandatory.Contains(Function(p) Not attrs.Contains(Function(a) p.Name.ToLower = a.Name.LocalName.ToLower), missing) Then
                Throw New ArgumentException(String.Format("Must specify value for property {0}.", missing.Name))
            End If

            ' Each attribute is tried against every XamlAware-marked property; a match on the
            ' property name or on ElementName, ignoring case, assigns it, and an attribute that
            ' matches nothing is ignored.
            For Each attribute As XAttribute In attrs
                For Each p As PropertyInfo In properties
                    Dim atts() As Object = p.GetCustomAttributes(True)
                    For Each att As Object In atts
                        If TypeOf att Is XamlAwareAttribute Then
                            Dim attr As XamlAwareAttribute = att
                            If p.Name.ToLower = attribute.Name.LocalName.ToLower Or If(attr.ElementName, "").ToLower = attribute.Name.LocalName.ToLower Then
                                ' Plain types first receive the raw string; when the property is
                                ' not a String, SetValue throws and the catch converts instead, so
                                ' Width="100" on an Integer property becomes 100.
                                If attr.IsPlainType Then
                                    Try
                                        p.SetValue([Me], attribute.Value)
                                    Catch ex As Exception
                                        p.SetValue([Me], Convert.ChangeType(attribute.Value, p.PropertyType))
                                    End Try
                                Else
                                    ' The converter type named by Initializer is constructed with
                                    ' the game, and its ConvertFromString result is stored as is.
                                    Dim c As TypeConverter = Activator.CreateInstance(attr.Initializer, g)
                                    p.SetValue([Me], c.ConvertFromString(attribute.Value))
                                End If
                            End If
                            attr = Nothing
                        End If
                    Next
                Next
            Next
            ' Static, so the list is built on the first call and reused by every later call. Any
            ' exported type whose full name contains "Ixteria.UI.Controls." qualifies.
            Static type_candidates As List(Of Type) = (From item In GetType(UIElementBase).Assembly.ExportedTypes Where item.FullName.Contains("Ixteria.UI.Controls.") Select item).ToList()
            ' Each child is either a control, matched by exact type name, or a property element
            ' named after the current type.
            For Each elem As XElement In xaml.Elements

                ' The candidate whose simple name is the element name, case included.
                Dim childType As Type = type_candidates.FirstOrDefault(Function(t) t.Name = elem.Name.LocalName)
                If childType IsNot Nothing Then
                    ' Unlike the property-element path, this control gets the current element
                    ' rather than the game as its constructor argument; this method does not store
                    ' it anywhere itself.
                    Dim c As Controls.UIElementBase = Activator.CreateInstance(childType, [Me])
                    Load(elem, c, g)
                Else
                    Dim localname As String = [Me].GetType.Name
                    ' This is a prefix test on the simple type name, so any element name that
                    ' begins with it is treated as a property element.
                    If elem.Name.LocalName.StartsWith(localname) Then
                        Dim propname As String = GetRight(elem.Name.LocalName, ".")

                        Dim p As PropertyInfo = properties.FirstOrDefault(Function(item) item.Name = propname)
                        If p IsNot Nothing Then
                            ' Only properties declared exactly as UIElementBase take this path,
                            ' and only with a single child element whose type is a known control;
                            ' otherwise the property is left unchanged.
                            If p.PropertyType Is GetType(Controls.UIElementBase) Then
                                If elem.Elements.Count = 1 Then
                                    Dim childElement As XElement = elem.Elements.First()
                                    childType = type_candidates.FirstOrDefault(Function(t) t.Name = childElement.Name.LocalName)
                                    If childType IsNot Nothing Then
                                        Dim c As Controls.UIElementBase = Activator.CreateInstance(childType, [Me].Game)
                                        ' The control becomes the named property's value only
                                        ' when its load returns True.
                                        If Load(childElement, c, g) Then p.SetValue([Me], c)
                                    End If
                                End If
                            Else
                                ' Any other property type needs a constructor taking the game; a
                                ' failure to construct or load is caught here and leaves the
                                ' property as it was.
                                Try
                                    Dim obj As Object = Activator.CreateInstance(p.PropertyType, g)
                                    If LoadComplexProperty(elem, obj, g) Then p.SetValue([Me], obj)
                                Catch ex As System.Exception
                                End Try
                            End If
                        End If
                    End If
                End If
            Next

            ' Layout is updated only after all attributes and children have been applied.
            [Me].UpdateLayout()
            Return True
        End Function

        ''' <summary>
        ''' Fills a non-control object: attributes follow the same rules as Load, and child elements
        ''' named after a property, ignoring case, set that property. It returns True unless
        ''' something throws.
        ''' </summary>
        Public Shared Function LoadComplexProperty(ByVal n As XElement, ByVal [Me] As Object, ByVal g As Game) As Boolean
            Dim missing As PropertyInfo = Nothing
            Dim attrs As List(Of XAttribute) = (From a In n.Attributes Select a).ToList
            Dim properties() As PropertyInfo = [Me].GetType.GetProperties
            Dim mandatory As List(Of PropertyInfo) = (From item In properties Where item.GetCustomAttributes(GetType(XamlAwareAttribute), True).Contains(Function(a As Object) (TypeOf (a) Is XamlAwareAttribute AndAlso DirectCast(a, XamlAwareAttribute).CanBeNull = False)) Select item).ToList
            If mandatory.Contains(Function(p) Not attrs.Contains(Function(a) p.Name.ToLower = a.Name.LocalName.ToLower), missing) Then
                Throw New ArgumentException(String.Format("Must specify value for property {0}.", missing.Name))
            End If
            For Each attribute As XAttribute In attrs
                For Each p As PropertyInfo In properties
                    Dim atts() As Object = p.GetCustomAttributes(True)
                    For Each att As Object In atts
                        If TypeOf att Is XamlAwareAttribute Then
                            Dim attr As XamlAwareAttribute = att
                            If p.Name.ToLower = attribute.Name.LocalName.ToLower Or If(attr.ElementName, "").ToLower = attribute.Name.LocalName.ToLower Then
                                If attr.IsPlainType Then
                                    Try
                                        p.SetValue([Me], attribute.Value)
                                    Catch ex As Exception
                                        p.SetValue([Me], Convert.ChangeType(attribute.Value, p.PropertyType))
                                    End Try
                                Else
                                    Dim c As TypeConverter = Activator.CreateInstance(attr.Initializer, g)
                                    p.SetValue([Me], c.ConvertFromString(attribute.Value))
                                End If
                            End If
                            attr = Nothing
                        End If
                    Next
                Next
            Next
            If n.Elements.Count > 0 Then
                ' there are potentially properties of subcontrols there.
                For Each subnode As XElement In n.Elements
                    If properties.Contains(Function(p As PropertyInfo) p.Name.ToLower = subnode.Name.LocalName.ToLower) Then
                        Dim p As PropertyInfo = (From item In properties Where item.Name.ToLower = subnode.Name.LocalName.ToLower).First
                        For Each att As Object In p.GetCustomAttributes(True)
                            If TypeOf att Is XamlAwareAttribute Then
                                Dim attr As XamlAwareAttribute = att
                                ' Plain and converter values come from an attribute named exactly
                                ' "Value", so the subnode must carry one, for example <Width
                                ' Value="4"/>.
                                Dim value As XAttribute = subnode.Attribute("Value")
                                If attr.IsPlainType Then
                                    Try
                                        p.SetValue([Me], value.Value)
                                    Catch ex As Exception
                                        p.SetValue([Me], Convert.ChangeType(value.Value, p.PropertyType))
                                    End Try
                                Else
                                    ' Without an Initializer, a subnode that has children becomes
                                    ' a new instance of the property type, built with the game and
                                    ' filled recursively; with neither, the property is left
                                    ' unchanged.
                                    If attr.Initializer IsNot Nothing Then
                                        Dim c As TypeConverter = Activator.CreateInstance(attr.Initializer, g)
                                        p.SetValue([Me], c.ConvertFromString(value.Value))
                                    ElseIf subnode.Elements.Count > 0 Then
                                        Dim obj As Object = Activator.CreateInstance(p.PropertyType, g)
                                        If LoadComplexProperty(subnode, obj, g) Then p.SetValue([Me], obj)
                                    End If
                                End If
                                attr = Nothing
                            End If
                        Next
                    End If

                Next
            End If
            Return True
        End Function

    End Class

End Namespace
