' Wraps one CreateDossierResultData under data, which stays Nothing until assigned.
Namespace Models
	Friend Class CreateDossierResult
		Public Property data As CreateDossierResultData
	End Class
End Namespace
