Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading.Tasks

Namespace Infra
Module HttpExtensions
    ''' <summary>
    ''' An extension method, so callers write client.PatchAsync(uri, content) just as they write
    ''' PostAsync.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Function PatchAsync(client As HttpClient, requestUri As String, content As HttpContent) As Task(Of HttpResponseMessage)
        Dim request = New HttpRequestMessage(New HttpMethod("PATCH"), requestUri) With {
            .Content = content
        }
        ' A non-success status is not thrown; it comes back as an ordinary response.
        Return client.SendAsync(request)
    End Function
End Module
End Namespace
