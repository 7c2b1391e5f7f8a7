Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Json
Imports System.Xml.Serialization
Imports Ixteria.Common.Helper
Imports System.IO

Namespace Runtime.Serialization
    ''' <summary>
    ''' Each instance serves one format, and Type picks the branch on each call; the shared
    ''' properties hold a ready instance for each format.
    ''' </summary>
    Public NotInheritable Class Serializer
        Public Property Type As SerializationType

        Public Shared Property XmlSerializer As Serializer

        Public Shared Property JsonSerializer As Serializer

        Public Shared Property BinarySerializer As Serializer

        ''' <summary>
        ''' Runs once before the class is first used, so the three shared instances exist before any
        ''' caller reads them.
        ''' </summary>
        Shared Sub New()
            XmlSerializer = New Serializer(Serialization.SerializationType.XML)
            JsonSerializer = New Serializer(Serialization.SerializationType.Json)
            BinarySerializer = New Serializer(Serialization.SerializationType.Binary)
        End Sub

        Public Sub New(Optional t As SerializationType = SerializationType.XML)
            Type = t
        End Sub

        ''' <summary>
        ''' Returns a MemoryStream that the caller owns and should dispose. XML builds its
        ''' serializer from obj's runtime type, so a Nothing obj fails there, while JSON uses the
        ''' declared type T.
        ''' </summary>
        Public Function Serialize(Of T)(obj As T) As MemoryStream
            Select Case Type
                Case SerializationType.XML
                    Dim m As New MemoryStream(), s As New System.Xml.Serialization.XmlSerializer(obj.GetType)
                    s.Serialize(m, obj)
                    ' Rewinds the stream so the caller reads from the start; left at the end, a
                    ' read would return no bytes.
                    m.Position = 0
                    Return m
                Case SerializationType.Binary
                    Dim b As New BinaryFormatter, m As New MemoryStream
                    b.Serialize(m, obj)
                    m.Position = 0
                    Return m
                Case SerializationType.Json
                    Dim j As New DataContractJsonSerializer(GetType(T)), m As New MemoryStream
                    j.WriteObject(m, obj)
                    m.Position = 0
                    Return m
                Case Else
                    Throw New ArgumentException("Invalid serialization type.")
            End Select
        End Function

        ''' <summary>
        ''' The wrapping MemoryStream is disposed when the stream overload returns.
        ''' </summary>
        Public Function Deserialize(Of T)(data As Byte()) As T
            Using m As New MemoryStream(data)
                Return Deserialize(Of T)(m)
            End Using
        End Function

        ''' <summary>
        ''' Reads from the stream's current position and leaves the stream open; the XML and JSON
        ''' branches build their serializer from T.
        ''' </summary>
        Public Function Deserialize(Of T)(stream As Stream) As T
            Select Case Type
                Case SerializationType.XML
                    Dim s As New System.Xml.Serialization.XmlSerializer(GetType(T))
                    Return ModuleTypeSystem.GenericCast(Of Object, T)(s.Deserialize(stream))
                Case SerializationType.Binary
                    Dim b As New BinaryFormatter
                    ' Unlike the other branches, this one converts the Object result to T
                    ' implicitly.
                    Return b.Deserialize(stream)
                Case SerializationType.Json
                    Dim s As New DataContractJsonSerializer(GetType(T))
                    Return ModuleTypeSystem.GenericCast(Of Object, T)(s.ReadObject(stream))
                Case Else
                    Throw New ArgumentException("Invalid serialization type.")
            End Select
        End Function

    End Class

End Namespace
