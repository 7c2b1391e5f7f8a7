Imports System
Imports System.ComponentModel
Namespace Metadata
    ''' <summary>
    '''  标记哪个类型可由XAML引用的内部XAML特 
    ''' </summary>
Public Class XamlAwareAttribute
    Inherits Attribute
    ''' <summary>
    '''  命名空间引用
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ElementName As String
    ''' <summary>
    '''  该属性是否可为空
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property CanBeNull As Boolean = True
    ''' <summary>
    '''  是否是储存形式
    ''' </summary>
    ''' <value>如果属性将会以NAMESAP.TypeConverter.ConvertFunction形式存储，那么请将其设置为False</value>
    ''' <remarks></remarks>
    Public Property IsPlainType As Boolean = True
    ''' <summary>
    '''  XAML初始化器
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Initializer As Type
End Class
End Namespace
