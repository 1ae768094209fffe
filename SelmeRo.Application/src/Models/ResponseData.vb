Namespace Models
	''' <summary>
	''' The fields of a signer that every signer reply carries.
	''' </summary>
	Friend Class GetSignRequestSignersResponseDataBase
		Public Property id As Integer
		Public Property key As String
		Public Property email As String
		Public Property name As String
		Public Property role As String
		Public Property language As String
		Public Property auth_method As String
		Public Property phone As String
		Public Property redirect_url As String
		Public Property sign_url As String
		Public Property allow_add_fields As String
		Public Property reject_reason As String
		Public Property created_at As String
		Public Property updated_at As String
	End Class

	Friend Class GetSignRequestDocumentsResponseData
		Public Property id As Integer
		Public Property name As String
		Public Property filename As String
		Public Property file_size As Integer
		Public Property created_at As String
		Public Property updated_at As String
	End Class

	''' <summary>
	''' The user who made a dossier; no field is read.
	''' </summary>
	Friend Class CreateDossierResultUserData
	End Class

	Friend Class NestedUserResponse
	End Class
End Namespace
