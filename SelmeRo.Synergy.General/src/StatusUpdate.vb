''' <summary>
''' Holds a dossier and its signees, each with a previous and a new status and their dates. The
''' dates are nullable, so a status can be stored without a date. These classes only carry values
''' and never compute or check them.
''' </summary>
Public Class StatusUpdateDossierInfo
	Public Property ConnectionId As Integer
	Public Property ID As Integer
	Public Property Title As String
	Public Property ExternalKey As Integer
	Public Property LastStatus As String
	Public Property LastStatusDate As Nullable(Of DateTime)
	Public Property NewStatus As String
	Public Property NewStatusDate As Nullable(Of DateTime)
	Public Property Signees As List(Of StatusUpdateDossierInfoSignee)
End Class

Public Class StatusUpdateDossierInfoSignee
	Public Property ID As Integer
	Public Property ExternalKey As String
	Public Property Name As String
	Public Property Email As String
	Public Property LastStatus As String
	Public Property LastStatusDate As Nullable(Of DateTime)
	Public Property NewStatus As String
	Public Property NewStatusDate As Nullable(Of DateTime)
End Class
