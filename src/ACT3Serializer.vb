' Converts between XML strings and objects with two serializers. The DataContract methods and the
' generic SerializeObject use DataContractSerializer, while DeserializeObject, SerializeObjectXML
' and SerializeObject(obj, type) use XmlSerializer. Every method is shared and stateless and
' builds a new serializer on each call. The two serializers produce different XML shapes, so text
' should be read back with the serializer that wrote it.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

Public Class ACT3Serializer

#Region "DataContract Deserialization"

    ''' <summary>
    ''' The result is typed as Object, and callers assign it to TData. Malformed XML, or a root
    ''' element that doesn't match TData's contract, makes ReadObject throw, and the exception is
    ''' rethrown to the caller.
    ''' </summary>
    Public Shared Function DeserializeDataContract(Of TData)(xmlData As String) As Object
        Try

            Dim _type As Type = GetType(TData)
            Dim serializer As New DataContractSerializer(_type)

            Dim reader As New StringReader(xmlData)
            ' The XmlTextReader wraps the string so that its resolver can be cleared. With no
            ' resolver, the reader does not fetch external DTDs or entities that the XML
            ' references.
            Dim w = New Xml.XmlTextReader(reader)
            w.XmlResolver = Nothing

            Dim obj As Object = serializer.ReadObject(w)

            Return obj
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Works like the generic overload but takes the target type at run time. There is no catch
    ''' here, so exceptions propagate directly.
    ''' </summary>
    Public Shared Function DeserializeDataContract(xmlData As String, _type As Type) As Object


        Dim serializer As New DataContractSerializer(_type)

        Dim reader As New StringReader(xmlData)
        Dim w = New Xml.XmlTextReader(reader)
        w.XmlResolver = Nothing

        Dim obj As Object = serializer.ReadObject(w)

        Return obj
    End Function

#End Region

#Region "Xml Serialization"

#Region "Deserialization"
    ''' <summary>
    ''' Null or empty input and any deserialization error both return Nothing, which is the default
    ''' of TModel (for example 0 for Integer). A caller therefore cannot tell a failure apart from
    ''' empty input.
    ''' </summary>
    Public Shared Function DeserializeObject(Of TModel)(ByVal xmlData As String) As TModel


        If String.IsNullOrEmpty(xmlData) Then Return Nothing

        Dim reader As New StringReader(xmlData)
        Dim serializer As New XmlSerializer(GetType(TModel))
        Dim retValue As TModel = Nothing

        Try
            retValue = CType(serializer.Deserialize(reader), TModel)
        Catch ex As Exception

        End Try

        Return retValue
    End Function

    Public Shared Function DeserializeObject(ByVal xmlData As String, ByVal _type As Type) As Object
        If String.IsNullOrEmpty(xmlData) Then Return Nothing


        Dim reader As New StringReader(xmlData)
        Dim serializer As New XmlSerializer(_type)
        Dim retValue As Object = Nothing

        Try
            retValue = serializer.Deserialize(reader)
        Catch ex As Exception

        End Try

        Return retValue
    End Function

#End Region


#Region "Serialization"

    ''' <summary>
    ''' Writes with DataContractSerializer rather than XmlSerializer, so its output pairs with
    ''' DeserializeDataContract and not with DeserializeObject.
    ''' </summary>
    Public Shared Function SerializeObject(Of TData)(obj As Object) As String
        Try

            Dim _type As Type = GetType(TData)
            Dim _serializer As New DataContractSerializer(_type)

            Dim xmlString As New StringWriter

            ' ChangeType returns obj unchanged when it is already exactly TData and converts
            ' IConvertible values. Otherwise it throws InvalidCastException.
            obj = Convert.ChangeType(obj, _type)

            Using stream As New Xml.XmlTextWriter(xmlString)

                _serializer.WriteObject(stream, obj)

            End Using

            ' The Using block disposes the XmlTextWriter before the string is read, so all
            ' buffered output has already been flushed into xmlString.
            Return xmlString.ToString

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A Nothing argument returns Nothing instead of an XML string.
    ''' </summary>
    Public Shared Function SerializeObjectXML(Of TModel)(ByVal toSerialize As TModel) As String
        If toSerialize Is Nothing Then Return Nothing

        Dim xmlString As New StringWriter
        Dim serializer As New XmlSerializer(GetType(TModel))
        serializer.Serialize(xmlString, toSerialize)

        Return xmlString.ToString
    End Function

    Public Shared Function SerializeObject(ByVal toSerialize As Object, _type As Type) As String
        If toSerialize Is Nothing Or _type Is Nothing Then Return Nothing

        Dim xmlString As New StringWriter
        ' XmlSerializer throws InvalidOperationException if toSerialize is a type the serializer
        ' was not built for, such as an unexpected subclass of _type.
        Dim serializer As New XmlSerializer(_type)
        serializer.Serialize(xmlString, toSerialize)

        Return xmlString.ToString
    End Function

#End Region
#End Region
End Class
