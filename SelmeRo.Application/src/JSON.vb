''' <summary>
''' JSON text of the service's requests and replies and of the stored settings. Property names
''' stay as declared (snake_case), dates are read as ISO 8601.
''' </summary>
Public Module JSON
    Public Function Serialize(obj As Object) As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(obj)
    End Function

    Public Function Deserialize(Of T)(text As String) As T
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(text)
    End Function
End Module
