Namespace Runtime.Serialization
    ''' <summary>
    ''' Chooses the branch in Serializer.Serialize and Deserialize; XML is the default.
    ''' </summary>
    Public Enum SerializationType As Integer
        XML = 0
        Binary = 1
        Json = 2
    End Enum
End Namespace
