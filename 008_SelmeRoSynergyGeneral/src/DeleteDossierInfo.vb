Public Class DeleteDossierInfo
	Public Property ID As Integer
	Public Property Title As String
	Public Property ExternalKey As Integer
	Public Property ConnectionId As Integer
	''' <summary>
	''' Left Nothing for completed dossiers; only in-progress dossiers get their signees filled.
	''' </summary>
	Public Property Signees As List(Of DeleteDossierInfoSignee)
End Class
