''' <summary>
''' Turns an error reply of the service into an exception whose message is the reply's message
''' (for example "Record not found"); the field errors, if any, follow as its inner exception.
''' </summary>
Friend Module Stiply2Exception
    Public Sub ThrowException(url As String, responseBody As String, jsonBody As String)
        Dim reply As Models.ResultError = Nothing
        Try
            reply = JSON.Deserialize(Of Models.ResultError)(responseBody)
        Catch ex As Exception
        End Try
        If reply Is Nothing OrElse String.IsNullOrWhiteSpace(reply.message) Then
            Throw New Exception(String.Format("{0}: {1}", url, responseBody))
        End If
        Dim inner As Exception = Nothing
        If reply.errors IsNot Nothing AndAlso reply.errors.Count > 0 Then
            inner = New Exception(String.Join("; ", reply.errors.Select(Function(e) e.Key & ": " & String.Join(", ", e.Value))))
        End If
        Throw New Exception(reply.message, inner)
    End Sub
End Module
