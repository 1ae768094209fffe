''' <summary>
''' Models.Create.Dossier with a ConnectionId.
''' </summary>
''' <summary>
''' Pairs a dossier to create with the connection it belongs to.
''' </summary>
Public Class CreateDossier
	Public Property ConnectionId As Integer
	Public Property Dossier As SelmeRo.Models.Create.Dossier
End Class
