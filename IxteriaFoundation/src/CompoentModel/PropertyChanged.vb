' Holds a changed property's name with its old and new values, and wraps that record in an
' EventArgs for change notifications. PropertyChangedEventArgs takes a ready IChangedPropertyInf
' or builds a ChangedPropertyInf from a name alone, and ConvertToBase lets a typed record travel
' as an Object-typed one.
Namespace CompoentModel
Public Class ChangedPropertyInf(Of T)
    Implements IChangedPropertyInf(Of T)

    Public Property PropertyName As String Implements IChangedPropertyInf(Of T).PropertyName
    Private m_OldValue As T
    Private m_NewValue As T

    Public ReadOnly Property OldValue As T Implements IChangedPropertyInf(Of T).OldValue
        Get
            Return m_OldValue
        End Get
    End Property

    Public ReadOnly Property NewValue As T Implements IChangedPropertyInf(Of T).NewValue
        Get
            Return m_NewValue
        End Get
    End Property

    ''' <summary>
    ''' The new value comes before the old one, and omitted values are the default of T, such as
    ''' Nothing or zero.
    ''' </summary>
    Public Sub New(propertyName As String, Optional newValue As T = Nothing, Optional oldValue As T = Nothing)
        MyClass.PropertyName = propertyName
        MyClass.m_OldValue = oldValue
        Me.m_NewValue = newValue
    End Sub

    Public Function ConvertToBase() As IChangedPropertyInf(Of Object) Implements IChangedPropertyInf(Of T).ConvertToBase
        ' The copy keeps the name and both values, boxed as Object.
        Return New ChangedPropertyInf(Of Object)(PropertyName, NewValue, OldValue)
    End Function

End Class
''' <summary>
''' Argument used for defining properties and pass the changed event.
''' </summary>
''' <typeparam name="T">The argument value type.</typeparam>
Public Class PropertyChangedEventArgs(Of T)
    Inherits EventArgs

    Public Property ChangedProperty As IChangedPropertyInf(Of T)

    Public Sub New(Optional propertyName As String = "Null", Optional cpi As IChangedPropertyInf(Of T) = Nothing)
        With Me
            ' A supplied record wins and propertyName is then ignored; otherwise only the name is
            ' set.
            .ChangedProperty = If(cpi IsNot Nothing, cpi, New ChangedPropertyInf(Of T)(propertyName))
        End With
    End Sub
End Class
End Namespace
