' Describes one signer for a sign request: contact, authentication, invitation, language and
' message details, plus the nested attachment, emandate and field types defined below.
Namespace Models
	Friend Class CreateSignRequestSignerRequest
		Public Property email As String
		Public Property name As String
		Public Property role As String
		''' <summary>
		''' An Integer rather than a Boolean, and it starts at 0 unless set.
		''' </summary>
		Public Property allow_add_fields As Integer = 0
		Public Property auth_method As String
		Public Property invitation_method As String
		Public Property phone As String
		Public Property language As String
		Public Property subject As String
		Public Property message As String
		Public Property redirect_url As String
		Public Property attachment_message As String
		Public Property attachments As AttachmentsRequest()
		Public Property emandate As EmandateRequest
		Public Property fields As SignerFieldRequest()
	End Class
	Friend Class SignerFieldRequest
		Public Property name As String
		Public Property type As String
		Public Property field_group As String
		''' <summary>
		''' Size, document, page and position are Nullable, so unset values stay Nothing instead of
		''' zero.
		''' </summary>
		Public Property width As Nullable(Of Double)
		Public Property height As Nullable(Of Double)
		Public Property document As Nullable(Of Integer)
		Public Property page As Nullable(Of Integer)
		Public Property x As Nullable(Of Double)
		Public Property y As Nullable(Of Double)
		''' <summary>
		''' Brackets escape the Optional keyword, and the flag defaults to False unless set.
		''' </summary>
		Public Property [optional] As Boolean
	End Class
	Friend Class EmandateRequest
		Public Property emandate_id As String
		Public Property instrument_code As String
		Public Property sequence_type As String
		''' <summary>
		''' Nullable, so no limit value is held until one is assigned.
		''' </summary>
		Public Property max_amount As Nullable(Of Integer)
	End Class

	''' <summary>
	''' Each entry gives a description and whether that attachment is optional.
	''' </summary>
	Friend Class AttachmentsRequest
		Public Property description As String
		Public Property [optional] As Boolean
	End Class
End Namespace
