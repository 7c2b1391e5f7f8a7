Namespace CompoentModel
''' <summary>
''' Describes one changed property: its name with the value before and after the change.
''' </summary>
''' <typeparam name="T">The property value type.</typeparam>
Public Interface IChangedPropertyInf(Of T)
    Property PropertyName As String
    ReadOnly Property OldValue As T
    ReadOnly Property NewValue As T

    ''' <summary>
    ''' The same change with its values typed as Object.
    ''' </summary>
    Function ConvertToBase() As IChangedPropertyInf(Of Object)
End Interface
End Namespace
