' Converts objects to and from in-memory streams, either as binary with BinaryFormatter or as XML
' with XmlSerializer. Each serialize method returns its stream left at the end of the written
' data. The matching deserialize method rewinds to position 0 before reading, so a returned stream
' can be passed straight back in. The deep-clone pair marks both directions with a Clone streaming
' context.
Option Compare Text

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

Public Class SerializationHelper

    ''' <summary>
    ''' 将对象序列化成内存数据流
    ''' </summary>
    ''' <param name="graph">对象的实例</param>
    ''' <returns>内存数据流</returns>
    Public Shared Function SerializeByBinary(ByVal graph As Object) As MemoryStream
        Dim stream As New MemoryStream
        Dim formatter As New BinaryFormatter
        formatter.Serialize(stream, graph)
        ' Position is left at the end, so any other reader of this stream must rewind it first.
        Return stream
    End Function

    ''' <summary>
    ''' 通过已经提供的内存数据流还原成对象
    ''' </summary>
    ''' <typeparam name="T">对象的类型</typeparam>
    ''' <param name="stream">对象实例的内存数据流</param>
    ''' <returns>对象实例</returns>
    Public Shared Function DeserializeByBinary(Of T)(ByVal stream As Stream) As T
        ' Rewinding needs a seekable stream and always reads from the start, whatever the caller's
        ' position.
        stream.Position = 0
        Dim formatter As New BinaryFormatter
        Return CType(formatter.Deserialize(stream), T)
    End Function

    Public Shared Function DeepCloneSerializeByBinary(ByVal graph As Object) As MemoryStream
        Dim stream As New MemoryStream
        Dim formatter As New BinaryFormatter
        ' Types that receive a StreamingContext during serialization see State = Clone here.
        formatter.Context = New StreamingContext(StreamingContextStates.Clone)
        formatter.Serialize(stream, graph)
        Return stream
    End Function

    Public Shared Function DeepCloneDeserializeByBinary(Of T)(ByVal stream As Stream) As T
        stream.Position = 0
        Dim formatter As New BinaryFormatter
        formatter.Context = New StreamingContext(StreamingContextStates.Clone)
        Return CType(formatter.Deserialize(stream), T)
    End Function

    ''' <summary>
    ''' 将对象序列化成XML数据流
    ''' </summary>
    ''' <param name="graph">对象的实例</param>
    ''' <returns>xml数据流</returns>
    Public Shared Function SerializeByXml(Of T)(ByVal graph As Object) As Stream
        Dim stream As New MemoryStream
        ' The serializer is built for T, not for graph's runtime type, so graph must match T.
        Dim serializer As New XmlSerializer(GetType(T))
        serializer.Serialize(stream, graph)
        Return stream
    End Function

    ''' <summary>
    ''' 通过已经提供的内存数据流还原成对象
    ''' </summary>
    ''' <typeparam name="T">对象的类型</typeparam>
    ''' <param name="stream">对象实例的xml数据流</param>
    ''' <returns>对象实例</returns>
    Public Shared Function DeserializeByXml(Of T)(ByVal stream As Stream) As T
        stream.Position = 0
        Dim serializer As New XmlSerializer(GetType(T))
        Return CType(serializer.Deserialize(stream), T)
    End Function
End Class
