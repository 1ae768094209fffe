Imports Exact.Data.QueryBuilderExtensions

Namespace Queries
''' <summary>
''' Finds dossier requests, submitted (status 1) or completed (status 3), that still carry a service
''' ID, so they can be removed at the service.
''' </summary>
Public Class GetDossiersToDelete
	Private Enum DossierFields
		''' <summary>
		''' These values are column indexes into the query result and must match the AppendSelect
		''' order in GetDataDossier.
		''' </summary>
		ID = 0
		HID = 1
		Description = 2

		''' <summary>
		''' Via vrij tekstveld
		''' </summary>
		StiplyID = 3

		''' <summary>
		''' Via vrij veld
		''' </summary>
		Connectie = 4
	End Enum

	Private Enum SigneeFields
		''' <summary>
		''' These values are column indexes and must match the AppendSelect order in GetDataSignees.
		''' </summary>
		ID = 0
		HID = 1

		''' <summary>
		''' Via CICNT->FullName, of HUMRES->FullName, of via vrij tekstveld
		''' </summary>
		Name = 2

		''' <summary>
		''' Via CICNT->cnt_email, of HUMRES->email, of via vrij tekstveld
		''' </summary>
		Email = 3

		Role = 4

		''' <summary>
		''' Via vrij tekstveld
		''' </summary>
		StiplyID = 5
	End Enum

	Private ReadOnly env As Exact.Core.Environment

	Private ReadOnly conn As Exact.Data.EDLConnection
	Private ReadOnly RequestType_Dossier As Integer
	Private ReadOnly RequestType_Signee As Integer

	Private ReadOnly ValidationOnly As Boolean = False

#Region "  PUBLIC"
	Public Sub New(ByRef env As Exact.Core.Environment, Optional ValidationMode As Boolean = False)
		Me.env = env
		Me.conn = env.Connection
		Me.ValidationOnly = ValidationMode
		Me.RequestType_Dossier = CInt(env.Setting(Exact.Core.SettingType.stSystem, "AlreTorSelmeRoReqTypeDossier", 0))
		Me.RequestType_Signee = CInt(env.Setting(Exact.Core.SettingType.stSystem, "AlreTorSelmeRoReqTypeSigner", 0))
		' Both settings default to 0 when missing; a value below 1 stops construction so no query
		' runs with an invalid request type.
		If Me.RequestType_Dossier < 1 OrElse Me.RequestType_Signee < 1 Then
			Throw New Exception("Missing Settings")
		End If
	End Sub

	''' <summary>
	''' Returns a list of DeleteDossierInfo items that are in the status ingediend.
	''' </summary>
	''' <param name="ID">Optional ID, for a specific dossier.</param>
	''' <param name="HID">Optional HID, to filter on a specific dossier.</param>
	''' <returns></returns>
	Public Function GetDossiersToDelete_DossierInProgress(Optional ID As String = "", Optional HID As Integer = 0) As List(Of DeleteDossierInfo)
		Dim RelatedDossier = GetDataDossier(True, ID, HID)
		' When the query gives Nothing, this returns Nothing rather than an empty list, so callers
		' must check for it.
		If RelatedDossier Is Nothing Then Return Nothing
		Dim Result As New List(Of DeleteDossierInfo)
		' UBound on the two-dimensional result gives the last row index.
		For idxDossier As Integer = 0 To UBound(RelatedDossier)
			' ID is the service's key from the free text field; ExternalKey is the local HID.
			Dim NewItemDossier As New DeleteDossierInfo With {
				.ID = RelatedDossier(idxDossier, DossierFields.StiplyID),
				.Title = RelatedDossier(idxDossier, DossierFields.Description),
				.ExternalKey = RelatedDossier(idxDossier, DossierFields.HID),
				.Signees = New List(Of DeleteDossierInfoSignee),
				.ConnectionId = RelatedDossier(idxDossier, DossierFields.Connectie)
			}

			' Signees are linked through the dossier's ID, not its HID.
			Dim RelatedSigner = GetDataSignees(RelatedDossier(idxDossier, DossierFields.ID))
			If RelatedSigner IsNot Nothing Then
				For idxSigner As Integer = 0 To UBound(RelatedSigner)
					' For signees ExternalKey is the local ID, unlike dossiers, which use the HID.
					Dim NewItemSigner As New DeleteDossierInfoSignee With {
						.Email = RelatedSigner(idxSigner, SigneeFields.Email),
						.ExternalKey = RelatedSigner(idxSigner, SigneeFields.ID),
						.ID = RelatedSigner(idxSigner, SigneeFields.StiplyID),
						.Name = RelatedSigner(idxSigner, SigneeFields.Name)
					}
					NewItemDossier.Signees.Add(NewItemSigner)
				Next
			End If

			Result.Add(NewItemDossier)
		Next
		Return Result
	End Function

	''' <summary>
	''' Returns a list of DeleteDossierInfo items that are in the status afgerond.
	''' </summary>
	''' <param name="ID">Optional ID, for a specific dossier.</param>
	''' <param name="HID">Optional HID, to filter on a specific dossier.</param>
	''' <returns></returns>
	Public Function GetDossiersToDelete_Completed(Optional ID As String = "", Optional HID As Integer = 0) As List(Of DeleteDossierInfo)
		Dim RelatedDossier = GetDataDossier(False, ID, HID)
		If RelatedDossier Is Nothing Then Return Nothing
		Dim Result As New List(Of DeleteDossierInfo)
		For idxDossier As Integer = 0 To UBound(RelatedDossier)
			' Signees are not loaded here and stay Nothing.
			Dim NewItemDossier As New DeleteDossierInfo With {
				.ID = RelatedDossier(idxDossier, DossierFields.StiplyID),
				.Title = RelatedDossier(idxDossier, DossierFields.Description),
				.ExternalKey = RelatedDossier(idxDossier, DossierFields.HID),
				.ConnectionId = RelatedDossier(idxDossier, DossierFields.Connectie)
			}
			Result.Add(NewItemDossier)
		Next
		Return Result
	End Function

#End Region

#Region "  PRIVATE"
	''' <summary>
	''' Geeft een lijst met alle gevonden dossieers die aan alle criteria voldoen.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetDataDossier(DossiersInProgress As Boolean, Optional ID As String = "", Optional HID As Integer = 0)
		' Parameters are numbered by position: each Add followed by Count gives that placeholder's
		' index, so Add calls must stay in step with AppendWhereParameter.
		Dim SQLParams As New List(Of Object)

		Dim SQL As New Exact.Data.QueryBuilder(conn)
		With SQL
			.AppendSelect("a.ID")
			.AppendSelect("a.HID")
			.AppendSelect("a.Description")

			.AppendSelect("a.FreeTextField_15 as StiplyID") ' StiplyID zodat we weten welk dossier er verwijderd moet worden in SelmeRo
			.AppendSelect("a.FreeIntField_05 as Connectie") ' Connectie zodat we weten welk dossier er verwijderd moet worden in SelmeRo

			.From = "Absences a"

			' dossiers
			SQLParams.Add(RequestType_Dossier)
			.AppendWhereParameter("a.Type", SQLParams.Count)

			' Ingediend of Afgerond
			If DossiersInProgress Then
				.AppendWhere("a.Status", 1) ' status ingediend
			Else
				.AppendWhere("a.Status", 3) ' status afgerond
			End If

			' filter
			If Not String.IsNullOrWhiteSpace(ID) Then
				SQLParams.Add(ID)
				.AppendWhereParameter("a.ID", SQLParams.Count)
			ElseIf HID > 0 Then
				SQLParams.Add(HID)
				.AppendWhereParameter("a.HID", SQLParams.Count)
			End If

			' is nog niet ontkoppeld van StiplyID, want anders wordt het dossier nog verwijderd in SelmeRo
			.AppendWhere("a.FreeTextField_15", Exact.Data.Operators.IsNotNull, Nothing)
			.AppendWhere("a.FreeTextField_15", Exact.Data.Operators.NotEqual, "")

			' Oldest start date first, with HID breaking ties.
			.AppendOrderBy("a.StartDateActual, a.HID")
		End With

		Return conn.Query(SQL, SQLParams.ToArray)
	End Function

	''' <summary>
	''' Geeft een lijst met alle gevonden signees die aan alle criteria voldoen.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetDataSignees(ID As String)
		Dim SQLParams As New List(Of Object)

		Dim SQL As New Exact.Data.QueryBuilder(conn)
		With SQL
			.AppendSelect("a.ID")
			.AppendSelect("a.HID")

			' Name comes from the contact person first, then the employee, then the free text
			' field; the collation keeps the CASE branches compatible.
			.AppendSelect("case " & vbCrLf &
				"when cp.cnt_ID is not null then cp.FullName collate database_default " & vbCrLf &
				"when h.res_id is not null then h.fullname collate database_default " & vbCrLf &
				"else a.FreeTextField_02 collate database_default " & vbCrLf &
				"end as Name")

			' For employees, FreeBoolField_05 = 1 selects the mail column instead of email.
			.AppendSelect("case " & vbCrLf &
				"when cp.cnt_ID is not null then cp.cnt_email collate database_default " & vbCrLf &
				"when h.res_id is not null then case when a.FreeBoolField_05 = 1 then h.mail collate database_default else h.email collate database_default end " & vbCrLf &
				"else a.FreeTextField_03 collate database_default " & vbCrLf &
				"end as Email")

			.AppendSelect("a.FreeIntField_01 as Role")

			.AppendSelect("a.FreeTextField_15 as StiplyID") ' StiplyID zodat we weten welk dossier er verwijderd moet worden in SelmeRo

			.From = "Absences a"

			.AppendFrom(Exact.Data.JoinType.jtLeftOuter, "cicntp cp", "cp.cnt_id = a.CustomerContactID")
			' An EmpID of 0 becomes NULL, so no employee matches and the free text values are
			' used.
			.AppendFrom(Exact.Data.JoinType.jtLeftOuter, "humres h", "h.res_id = case when a.EmpID = 0 then NULL else a.EmpID end")

			'Signees
			SQLParams.Add(RequestType_Signee)
			.AppendWhereParameter("a.Type", SQLParams.Count)

			'status
			.AppendWhere("a.Status", Exact.Data.Operators.NotEqual, 2) 'status <> 2 (ingetrokken)

			'Dossier
			SQLParams.Add(ID)
			.AppendWhereParameter("a.RelatedRequestID", SQLParams.Count)
			' Sorted by FreeIntField_05, then HID.
			.OrderBy = "a.FreeIntField_05, a.HID"
		End With

		Return conn.Query(SQL, SQLParams.ToArray)
	End Function
#End Region

End Class
End Namespace
