' Sends every request of the client through one routine, ExecuteTask, and defines ExecuteParams,
' which holds the ids, query values, body and return type that ExecuteTask reads. ExecuteTask
' refreshes the token, resets the shared HttpClient, builds the address with GetURL, and sends
' either the multipart form or a message with an optional JSON body. It repeats the send after
' rate-limit waits. A success becomes a string or a DocumentBytes, while any other reply goes to
' Stiply2Exception.ThrowException with the address, the response body and the JSON that was sent.
Imports SelmeRo.Application.Models
Imports SelmeRo.Models
Imports System.Net.Http.Headers
Imports System.Net.Http

Partial Public Class StiplyClient

#Region "IsAlive"
	''' <summary>
	''' Defaults are 0 for every id, no body, form or query, and String as the return type; GetURL
	''' ignores any ids an endpoint does not use.
	''' </summary>
	Private Class ExecuteParams
		Enum DataTypeToReturn
			[String]
			RawDocument
		End Enum
		Private _DossierID As Integer = 0
		Public Property DossierID As Integer
			Get
				Return Me._DossierID
			End Get
			Set(ByVal Value As Integer)
				Me._DossierID = Value
			End Set
		End Property
		Private _SignerID As Integer = 0
		Public Property SignerID As Integer
			Get
				Return Me._SignerID
			End Get
			Set(ByVal Value As Integer)
				Me._SignerID = Value
			End Set
		End Property
		Private _DocumentID As Integer = 0
		Public Property DocumentID As Integer
			Get
				Return Me._DocumentID
			End Get
			Set(ByVal Value As Integer)
				Me._DocumentID = Value
			End Set
		End Property

		Private _JSonBody As Object = Nothing
		Public Property JSonBody As Object
			Get
				Return Me._JSonBody
			End Get
			Set(ByVal Value As Object)
				Me._JSonBody = Value
			End Set
		End Property

		Private _FormData As MultipartFormDataContent = Nothing
		Public Property FormData As MultipartFormDataContent
			Get
				Return Me._FormData
			End Get
			Set(ByVal Value As MultipartFormDataContent)
				Me._FormData = Value
			End Set
		End Property

		Private _QueryParams As Dictionary(Of String, String) = Nothing
		Public Property QueryParams As Dictionary(Of String, String)
			Get
				Return Me._QueryParams
			End Get
			Set(ByVal Value As Dictionary(Of String, String))
				Me._QueryParams = Value
			End Set
		End Property

		Private _DataType As DataTypeToReturn = DataTypeToReturn.String
		Public Property DataType As DataTypeToReturn
			Get
				Return Me._DataType
			End Get
			Set(ByVal Value As DataTypeToReturn)
				Me._DataType = Value
			End Set
		End Property
	End Class

	''' <summary>
	''' Returns Object, which is a String or a DocumentBytes depending on Params.DataType, and
	''' callers cast it.
	''' </summary>
	Private Async Function ExecuteTask(url As URLs, method As Net.Http.HttpMethod, Params As ExecuteParams) As Task(Of Object)
		' The token is checked first, since it may create the client; InitHttpClient then clears
		' the default headers, so Authorization is set only afterwards.
		GenerateBearer(method)
		InitHttpClient()
		_httpClient.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", Bearer.access_token)
		Dim Adress As String = GetURL(url, Params.DossierID, Params.SignerID, Params.DocumentID)

		If Not Params.QueryParams Is Nothing AndAlso Params.QueryParams.Count > 0 Then
			' Keys are inserted as they are and values are escaped, for example
			' $page=2&$page_size=100.
			Dim q As String = String.Join("&", Params.QueryParams.Select(Function(kvp) String.Format("{0}={1}", kvp.Key, Uri.EscapeDataString(kvp.Value))))
			Adress &= String.Format("?{0}", q)
		End If

		Dim request As New HttpRequestMessage(method, Adress)
		request.Headers.Add("Authorization", String.Format("Bearer {0}", Bearer.access_token))
		' The serialized JSON is kept as text so a retry can resend the same body and the error
		' path can report it.
		Dim JSonBody As String = ""
		If Not Params.JSonBody Is Nothing Then
			JSonBody = JSON.Serialize(Params.JSonBody)
			request.Content = New StringContent(JSonBody, Text.Encoding.UTF8, "application/json")
		End If

		Try
			Dim Tries As Integer = 0
			Dim result As Net.Http.HttpResponseMessage
			' The loop repeats only after WaitIfNecessary_NeedRetry has waited out a 429. The
			' repeat then runs the token check and client reset again and rebuilds the request
			' with the same Params before resending.
			Do
				' A sent HttpRequestMessage cannot be sent again by HttpClient, so each retry
				' builds a fresh one with a possibly refreshed token.
				If Tries > 0 Then
					GenerateBearer(method)
					InitHttpClient()
					_httpClient.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", Bearer.access_token)
					request = New HttpRequestMessage(method, Adress)
					request.Headers.Add("Authorization", String.Format("Bearer {0}", Bearer.access_token))
					If Not Params.JSonBody Is Nothing Then request.Content = New StringContent(JSonBody, Text.Encoding.UTF8, "application/json")
				End If
				' Form data goes through PostAsync on the address, so the prepared request and the
				' method argument are not used for it.
				If Not Params.FormData Is Nothing Then
					result = Await _httpClient.PostAsync(Adress, Params.FormData)
				Else
					result = Await _httpClient.SendAsync(request)
				End If
				Tries += 1
			Loop While Tries < 5 AndAlso WaitIfNecessary_NeedRetry(result)

			' If the fifth send also gets a 429, the loop stops before waiting and this throws. A
			' 429 without a Retry-After delta ends the loop early and is handled as an ordinary
			' failure below.
			If Tries >= 5 AndAlso result.StatusCode = 429 Then Throw New Exception("Retried 5 times, failed.")

			If result.IsSuccessStatusCode Then
				If Params.DataType = ExecuteParams.DataTypeToReturn.String Then
					Dim content = Await result.Content.ReadAsStringAsync()
					Return content
				ElseIf Params.DataType = ExecuteParams.DataTypeToReturn.RawDocument Then
					Dim document = Await result.Content.ReadAsByteArrayAsync()
					Dim docBytes = New Read.DocumentBytes With { _
										.Document = document,
										.FileName = result.Content.Headers.ContentDisposition.FileName,
										.MimeType = result.Content.Headers.ContentType.MediaType}
					' Surrounding quotes are stripped in pairs, so a file name of ""a.pdf"" with
					' two layers of quotes ends up as a.pdf.
					If docBytes.FileName.StartsWith("""") AndAlso docBytes.FileName.EndsWith("""") Then
						Do While docBytes.FileName.StartsWith("""") AndAlso docBytes.FileName.EndsWith("""")
							docBytes.FileName = docBytes.FileName.Substring(1, docBytes.FileName.Length() - 2)
						Loop
					End If
					Return docBytes
				Else
					Throw New NotImplementedException(String.Format("Data type to return: {0} not implemented", Params.DataType))
				End If
			Else
				Dim content = Await result.Content.ReadAsStringAsync()

				' A non-success reply is passed on with the address, the raw body and the JSON
				' that was sent, for error reporting.
				Stiply2Exception.ThrowException(Adress, content, JSonBody)
			End If
		Catch ex As Exception
			Throw
		Finally
			' The shared client is reset after every call, whether it succeeded or failed.
			_httpClient.DefaultRequestHeaders.Clear()
			_httpClient.CancelPendingRequests()
		End Try

		' Reached only if ThrowException returns without throwing.
		Return Nothing

	End Function
#End Region

End Class
