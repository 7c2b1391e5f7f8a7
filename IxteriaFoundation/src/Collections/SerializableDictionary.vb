' A Dictionary that XmlSerializer can read and write: each entry becomes a Key element followed by
' a Value element, each holding its object serialized by an XmlSerializer for that type. ReadXml
' expects exactly the layout WriteXml produces, inside a wrapping element written by the caller.
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Collections
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.Runtime.CompilerServices

Namespace Collections
''' -----------------------------------------------------------------------------
''' Class:	SerializableDictionary
''' 
''' ----------------------------------------------------------------------------
<XmlRoot("Dictionary")>
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements IXmlSerializable

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(dictionary As IDictionary(Of TKey, TValue))
        MyBase.New(dictionary)
    End Sub

    Public Sub New(comparer As IEqualityComparer(Of TKey))
        MyBase.New(comparer)
    End Sub

    Public Sub New(capacity As Integer)
        MyBase.New(capacity)
    End Sub

    Public Sub New(capacity As Integer, comparer As IEqualityComparer(Of TKey))
        MyBase.New(capacity, comparer)
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Copies into a plain Dictionary built with the default key comparer, so a custom comparer
    ''' given to a constructor is not carried over.
    ''' </summary>
    Public Function GetDictionary() As Dictionary(Of TKey, TValue)
        Dim dic = New Dictionary(Of TKey, TValue)
        For Each kv As KeyValuePair(Of TKey, TValue) In Me
            dic.Add(kv.Key, kv.Value)
        Next
        Return dic
    End Function

    Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
        Dim keySerializer As New XmlSerializer(GetType(TKey))
        Dim valueSerializer As New XmlSerializer(GetType(TValue))

        Dim wasEmpty = reader.IsEmptyElement
        reader.Read()

        ' An empty element such as <Dictionary/> has no end tag, so after the Read there is
        ' nothing left to consume.
        If wasEmpty Then
            Return
        End If

        ' Reads Key/Value pairs until the wrapper's end tag; MoveToContent skips whitespace
        ' between pairs, and Add throws if the XML repeats a key.
        While reader.NodeType <> XmlNodeType.EndElement
            reader.ReadStartElement("Key")
            Dim key = CType(keySerializer.Deserialize(reader), TKey)
            reader.ReadEndElement()

            reader.ReadStartElement("Value")
            Dim value = CType(valueSerializer.Deserialize(reader), TValue)
            reader.ReadEndElement()

            Add(key, value)
            reader.MoveToContent()
        End While
        ' Consumes the wrapper's end tag so the caller's reader continues after this element.
        reader.ReadEndElement()
    End Sub

    Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml

        Dim keySerializer = New XmlSerializer(GetType(TKey))
        Dim valueSerializer = New XmlSerializer(GetType(TValue))

        ' Only the pairs are written; the start and end tags of the wrapping element come from the
        ' serializer that calls WriteXml.
        For Each key As TKey In Me.Keys
            writer.WriteStartElement("Key")
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()

            writer.WriteStartElement("Value")
            Dim value As TValue = Me(key)
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()

        Next
    End Sub

    Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Throw New NotImplementedException()
    End Function

End Class
End Namespace
