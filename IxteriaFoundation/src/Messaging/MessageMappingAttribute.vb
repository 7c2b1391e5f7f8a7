' Attribute that pairs event names with message types by index, so eventNames(i) maps to
' messages(i).
Namespace Messaging
<AttributeUsage(AttributeTargets.All)>
Public Class MessageMappingAttribute
    Inherits Attribute
    Public Property MessageMappings As New Dictionary(Of String, MessageType)
    Public Sub New(eventNames As String(), messages As MessageType())

        If eventNames.Length <> messages.Length Then
            Throw New ArgumentNullException("Event names are not all mapped to one message type.")
        End If

        For i = 0 To eventNames.Length - 1
            ' Add throws on a repeated event name, so each name may appear only once.
            MessageMappings.Add(eventNames.ElementAt(i), messages.ElementAt(i))
        Next


    End Sub

End Class
End Namespace
