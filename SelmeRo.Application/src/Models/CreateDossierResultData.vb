' Holds a dossier's identifiers, title, signing settings, status text, timestamps, owning user and
' signers.
Namespace Models
	Friend Class CreateDossierResultData
		Public Property id As Integer
		Public Property key As String
		Public Property external_key As String
		Public Property title As String
		Public Property signing_type As String
		Public Property signing_sequence_type As String
		Public Property status As String
		''' <summary>
		''' Each DateTime here is Nullable, so a missing value stays Nothing rather than becoming
		''' DateTime.MinValue.
		''' </summary>
		Public Property sent_at As Nullable(Of DateTime)
		Public Property expires_at As Nullable(Of DateTime)
		Public Property canceled_at As Nullable(Of DateTime)
		Public Property rejected_at As Nullable(Of DateTime)
		Public Property all_signed_at As Nullable(Of DateTime)
		Public Property call_back_url As String
		Public Property reject_reason As String
		Public Property message As String
		Public Property comment As String
		Public Property created_at As Nullable(Of DateTime)
		Public Property updated_at As Nullable(Of DateTime)
		Public Property user As CreateDossierResultUserData
		''' <summary>
		''' Reuses the list-entry signer type from GetSignRequestSignersResponse, so signers here
		''' share its base fields.
		''' </summary>
		Public Property signers As GetSignRequestSignersResponseData()
		Public Property message_timestamp As String

	End Class
End Namespace
