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

''' <summary>
''' A signee of a dossier to delete: ID is the service's signer id, ExternalKey the ID of the
''' signer request.
''' </summary>
Public Class DeleteDossierInfoSignee
	Public Property ID As Integer
	Public Property ExternalKey As String
	Public Property Name As String
	Public Property Email As String
End Class
