Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module JSonHelper
    ''' <summary>The JSON text indented for reading; text that is no JSON comes back as it is.</summary>
    Public Function FormatJSon(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return json
        Try
            Return JToken.Parse(json).ToString(Formatting.Indented)
        Catch ex As JsonReaderException
            Return json
        End Try
    End Function
End Module
