Imports Ixteria.Foundation.Collections
Imports Ixteria.Foundation.Runtime.Serialization

Public Class SerializationTests

    <Theory>
    <InlineData(SerializationType.XML)>
    <InlineData(SerializationType.Json)>
    <InlineData(SerializationType.Binary)>
    Public Sub Serializer_RoundTripsADictionary(type As SerializationType)
        ' XmlSerializer cannot write a plain Dictionary, so XML goes through SerializableDictionary.
        Dim dic As Dictionary(Of String, Integer) = If(type = SerializationType.XML,
            New SerializableDictionary(Of String, Integer), New Dictionary(Of String, Integer))
        dic.Add("one", 1) : dic.Add("two", 2)
        Dim s As New Serializer(type)
        Dim back As Dictionary(Of String, Integer)
        ' The stream Serialize returns is read back as it comes.
        Using ms = s.Serialize(dic)
            back = If(type = SerializationType.XML,
                s.Deserialize(Of SerializableDictionary(Of String, Integer))(ms),
                s.Deserialize(Of Dictionary(Of String, Integer))(ms))
        End Using

        Assert.Equal(2, back.Count)
        Assert.Equal(1, back("one"))
        Assert.Equal(2, back("two"))
    End Sub

    <Fact>
    Public Sub SerializableDictionary_ReadsEmptyAndFilledDictionariesInsideAList()
        ' An empty dictionary is a self-closed element; the reader must go on with the next one.
        Dim filled As New SerializableDictionary(Of String, String) From {{"a", "x"}, {"b", "y"}}
        Dim list As New List(Of SerializableDictionary(Of String, String)) From {
            New SerializableDictionary(Of String, String), filled}

        Dim back = Serializer.XmlSerializer.Deserialize(Of List(Of SerializableDictionary(Of String, String)))(
            Serializer.XmlSerializer.Serialize(list).ToArray())

        Assert.Equal(2, back.Count)
        Assert.Empty(back(0))
        Assert.Equal("x", back(1)("a"))
        Assert.Equal("y", back(1)("b"))
    End Sub

End Class
