' Shows an editable card for an attachment record linked to a definition and a document, backed by
' the BCDataSource "bc". Page_Load checks access, works out the read-only state, rewrites the
' pending data action, applies it, works out read-only again and then sets up the header and the
' document browser filter. After a successful save or delete on an editable page, the hidden
' DoClose field is set to 1.
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports Exact.Core
Imports Exact.Common
Imports RalnoNo.General


Public Class RalnoNoDefinitionFixedAttachment
	Inherits Base

#Region "Private variables"
	Private mDataHelper As DataHelper = Nothing

#End Region

#Region "Properties"
	Protected WithEvents DoClose As InputField
	Protected WithEvents Card As CardControl
	Protected WithEvents hdr As Header
	Protected WithEvents hdrProps As HeaderProperties
	Protected WithEvents Buttons As ButtonBar
	Protected WithEvents btnSave As Button
	Protected WithEvents btnDelete As Button
	Protected WithEvents btnClose As Button
	Protected WithEvents bc As BCDataSource
	Protected WithEvents cr As CardRow
	Protected WithEvents cc As CardColumn
	Protected WithEvents csGeneral As CardSection
	Protected WithEvents cfDefinition As CardField
	Protected WithEvents DefIDTitle As InputField
	Protected WithEvents cfDocumentID As CardField
	Protected WithEvents DocumentID As BrowseField
	Protected WithEvents cfAttachmentType As CardField
	Protected WithEvents AttachmentType As ComboBox
	Protected WithEvents cfAttachmentMergeType As CardField
	Protected WithEvents AttachmentMergeType As ComboBox

	Private ReadOnly Property DataHelper As DataHelper
		Get
			' Created on first use and then reused for the rest of the request, using the base
			' page's conn and env.
			If mDataHelper Is Nothing Then
				mDataHelper = New DataHelper(conn, env)
			End If
			Return mDataHelper
		End Get
	End Property
#End Region

#Region "Set Readonly"
	''' <summary>
	''' The page becomes read-only if the user lacks definition edit rights or the parent
	''' definition's Status is "R" or "A". Nothing here sets it back to False, so each call can only
	''' make it stricter.
	''' </summary>
	Private Sub SetReadOnly()
		Dim vStatus As Object
		If Not Security.HasDefinitionEditRights(env) then
			[ReadOnly] = True
		End If
		If bc.Prop("DefID").Value IsNot Nothing Then
			vStatus = DataHelper.SingleValue("RalnoNoDefs", "ID", bc.Prop("DefID").Value, "Status")
			If vStatus = "R" OrElse vStatus = "A" then
				[ReadOnly] = True
			End If
		End If
	End Sub

#End Region

#Region "Initialisations"
	Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
		MultiBrowserSupport = True
		AppUserLicenseType = UserLicenseType.Base
		AppSecurityLevel = 10
		RenderDirtyCheck = DirtyCheck.None
		IgnoreCallStack = true
	End Sub

	Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
		If Not Security.HasPageAccess(env) Then AccessDenied()
		SetReadOnly
		' An editable page opened fresh, with no pending action, must carry a DefID in the query
		' string.
		If Not [ReadOnly] AndAlso bc.Action = BCDataSourceAction.DoNothing AndAlso Request.QueryString("DefID") Is Nothing Then
			AccessDenied()
		End If
		If Not [ReadOnly] Then
			' Save and insert map to RefreshData and delete maps to ReturnData, so the check after
			' Apply can recognise a finished write by these two actions alone.
			If bc.Action = BCDataSourceAction.ApplyDirtyData OrElse bc.Action = BCDataSourceAction.InsertData Then
				bc.Action = BCDataSourceAction.RefreshData
			End If
			If bc.Action = BCDataSourceAction.DeleteData Then bc.Action = BCDataSourceAction.ReturnData
		End If
		bc.Apply()
		' Runs again because Apply may have loaded or changed the record's DefID, and that decides
		' the definition status check.
		SetReadOnly()
		InitControls()
		If Not [ReadOnly] Then
			If bc.Action = BCDataSourceAction.RefreshData OrElse bc.Action = BCDataSourceAction.ReturnData Then
				' A write that produced validation errors leaves DoClose unset, so the page stays
				' open to show them.
				If bc.Errors.Count = 0 Then
					DoClose.Value = 1
				End If
			End If
		End If
		RenderDirtyCheck = DirtyCheck.None
	End Sub

	Private Sub InitControls()
		' A DoNothing start action means a new record, so the caption gets ":New" instead of the
		' record's DefIDTitle.
		If bc.StartAction = BCDataSourceAction.DoNothing Then
			hdr.Caption = term.ConstructTerm(421087, "Definition: Fixed attachment", 1355, ":New")
		Else
			hdr.Caption = term.ConstructTerm(421087, "Definition: Fixed attachment", 0, CStr(bc.Prop("DefIDTitle").Value))
		End If
		DocumentID.BrowserWhereClause = "TypeID not in (select LinkID from RalnoNoDocumentType where ContainsTemplates = 1)"
		' For merge type "M", only documents with a docx or docm attachment can be picked;
		' otherwise any document with an attachment qualifies. Both cases exclude document types
		' that contain templates.
		If AttachmentMergeType.Value IsNot Nothing AndAlso AttachmentMergeType.Value = "M" then
				DocumentID.BrowserWhereClause &= " and exists(select * from Attachments sub where sub.Entity = BacoDiscussions.ID and sub.EntityType = 2 and sub.AttachmentFileExtension in ('docx', 'docm'))"
		else
				DocumentID.BrowserWhereClause &= " and exists(select * from Attachments sub where sub.Entity = BacoDiscussions.ID and sub.EntityType = 2)"
		End If

	End Sub

#End Region

End Class
