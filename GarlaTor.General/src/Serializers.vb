' Wraps XmlSerializer to turn an XML string into an object of type T and back. Both directions
' catch every exception and return Nothing instead. Both also close and dispose their string
' reader or writer in Finally.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text
Imports System.Xml

Public Module Serializers
    Public Function Xml2Object(Of T)(ByVal xml As String) As T
        Dim result As T
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(T))
        Dim reader As StringReader = New StringReader(xml)
        Try
            ' The exception is discarded, so malformed XML yields Nothing, which for a value type
            ' T is its default value.
            result = CType(CType(serializer.Deserialize(reader), T), T)
        Catch ex As Exception

            result = Nothing
        Finally
            reader.Close()
            reader.Dispose()
            reader = Nothing
        End Try

        Return result
    End Function

    Public Function Object2Xml(Of T)(ByVal obj As T, ByVal Utf8 As Boolean) As String
        Dim result As String
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(T))
        Dim writer As StringWriter
        ' A plain StringWriter reports UTF-16, which XmlSerializer writes into the XML
        ' declaration. Utf8StringWriter makes that declaration say utf-8, although the result is
        ' still a .NET string.
        If Utf8 Then
            writer = New Utf8StringWriter()
        Else
            writer = New StringWriter()
        End If

        Try
            serializer.Serialize(writer, obj)
            result = writer.ToString()
        Catch ex As Exception

            result = Nothing
        Finally
            writer.Close()
            writer.Dispose()
            writer = Nothing
        End Try

        Return result
    End Function

    Public Class Utf8StringWriter
        Inherits StringWriter

        Public Overrides ReadOnly Property Encoding() As Encoding
            Get
                Return Encoding.UTF8
            End Get
        End Property
    End Class
End Module
