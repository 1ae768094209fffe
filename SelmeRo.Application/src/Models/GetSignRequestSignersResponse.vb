' Defines two signer response wrappers, one holding a sequence and one a single signer. Both item
' types inherit GetSignRequestSignersResponseDataBase, and only the single form adds attachments,
' fields, progress and idin details.
Namespace Models
	Friend Class GetSignRequestSignersResponse
		Public Property data As IEnumerable(Of GetSignRequestSignersResponseData)
	End Class
	''' <summary>
	''' Adds nothing to its base, so list entries get their own type name.
	''' </summary>
	Friend Class GetSignRequestSignersResponseData
		Inherits GetSignRequestSignersResponseDataBase
	End Class
	Friend Class GetSignRequestSignerResponse
		Public Property data As GetSignRequestSignerResponseData
	End Class
	Friend Class GetSignRequestSignerResponseData
		Inherits GetSignRequestSignersResponseDataBase
		Public Property attachment_message As String
		Public Property attachments As AttachmentResponse()
		Public Property fields As FieldResponse()
		Public Property signer_progresses As SignerProgressResponse()
		Public Property idin As SignerIdinResponse

	End Class
	''' <summary>
	''' Linked to its signer through signer_id.
	''' </summary>
	Friend Class AttachmentResponse
		Public Property id As Integer
		Public Property description As String
		Public Property [optional] As Boolean
		Public Property has_document As Boolean
		Public Property signer_id As Integer
	End Class
End Namespace
