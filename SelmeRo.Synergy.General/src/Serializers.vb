' Converts objects of any XML-serializable type to and from XML text with XmlSerializer, working
' only in memory through string readers and writers. Neither direction lets an exception escape: a
' failed parse or a failed write returns Nothing, so callers must test the result instead of
' catching.
Imports System.IO
Imports System.Xml.Serialization

Public Module Serializers
    Public Function Xml2Object(Of T)(xml As String) As T
        Dim Serializer As XmlSerializer = New XmlSerializer(GetType(T))
        Dim Reader As StringReader = New StringReader(xml)
        Dim dossier As T
        Try
            dossier = CType(Serializer.Deserialize(Reader), T)
            Return dossier
        Catch ex As Exception
            ' For a value type T, Nothing here is that type's default value, not null.
            dossier = Nothing
            Return dossier
        Finally
            Reader.Close()
            Reader.Dispose()
            Reader = Nothing
        End Try
    End Function
    Public Function Object2Xml(Of T)(obj As T, Optional Utf8 As Boolean = True) As String
        Dim Serializer As XmlSerializer = New XmlSerializer(GetType(T))
        Dim Writer As StringWriter
        If Utf8 Then
            ' A plain StringWriter reports UTF-16, and XmlSerializer writes the writer's encoding
            ' into the XML declaration; this subclass makes the declaration say utf-8.
            Writer = New Utf8StringWriter
        Else
            Writer = New StringWriter
        End If
        Try
            Serializer.Serialize(TextWriter:=Writer, o:=obj)
            Dim xml As String = Writer.ToString
            Return xml
        Catch ex As Exception
            Return Nothing
        Finally
            Writer.Close()
            Writer.Dispose()
            Writer = Nothing
        End Try
    End Function
    Public Class Utf8StringWriter
        Inherits StringWriter
        Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
            Get
                Return System.Text.Encoding.UTF8
            End Get
        End Property
    End Class
End Module
