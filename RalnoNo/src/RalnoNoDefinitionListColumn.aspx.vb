' Edits one column of a definition list through the bc data object. Page_Load first checks access
' and switches the page to read-only if edit or merge rights fail. It then rejects some bc
' actions, applies bc, and calls InitControls. InitControls sets up the form from the column's
' DataType. It builds the formatting options query, shows or hides the binary-type and
' double-spacing fields, and makes the close button return to the list page.
Imports RalnoNo.Actions
Imports RalnoNo.General
Imports RalnoNo.Merge
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page
Imports Exact.Common

Public Class RalnoNoDefinitionListColumn
	Inherits Exact.Web.UI.Page.Base

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
		Me.MultiBrowserSupport = True
		Me.AppUserLicenseType = Exact.Common.UserLicenseType.Pro
		Me.AppSecurityLevel = 10
		Me.RenderDirtyCheck = DirtyCheck.Disabled
		Me.IgnoreCallStack = True
	End Sub

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		If Not Security.HasPageAccess(env) Then
			AccessDenied()
		End If
		If Not Security.HasDefinitionEditRights(env) Then
			[ReadOnly] = True
		End If
		' Only an exception from the merge access check is acted on: the page goes read-only, save
		' is hidden, and the message is added to bc's errors.
		Try
			Security.HasWordMergeAccess(env, errmsg)
		Catch ex As Exception
			[ReadOnly] = True
			btnSave.Visible = False
			bc.Errors.Add(ex.Message)
		End Try

		If bc.Action = BCDataSourceAction.Delete OrElse
		   bc.Action = BCDataSourceAction.FilterSelect OrElse
		   bc.Action = BCDataSourceAction.NewCopy OrElse
		   bc.Action = BCDataSourceAction.Placeholder Then
			AccessDenied()
		End If

		' On postback for a Byte[] column, type "D" sets BinaryAction to "I" on both the field and
		' the bc property so both agree; any other type clears both.
		If IsPostBack AndAlso DataType.Value = "Byte[]" Then
			If BinaryType.Value = "D" Then
				BinaryAction.Value = "I"
				bc.Prop("BinaryAction").Value = "I"
			Else
				BinaryAction.Value = Nothing
				bc.Prop("BinaryAction").Value = Nothing
			End If
		End If

		bc.ListPage = "RalnoNoDefinitionList.aspx?BCAction=1&ID=" & bc.Prop("ListID").Value
		bc.Apply()
		' ListPage is built again after Apply, so it uses whatever ListID value bc holds once
		' Apply has run.
		bc.ListPage = "RalnoNoDefinitionList.aspx?BCAction=1&ID=" & bc.Prop("ListID").Value

		InitControls()

		RenderDirtyCheck = DirtyCheck.Disabled
	End Sub

	Private Sub InitControls()
		hdr.Caption = term.ConstructTerm(421026, "Definition: Column", 0, bc.Prop("ListIDName").Value)

		Dim qb As New Exact.Data.QueryBuilder(conn)

		qb.Select = "DatabaseChar, Description, TermID"
		qb.From = "DDTests"

		qb.AppendWhere("TableName", "RalnoNoDefColumns")
		qb.AppendWhere("FieldName", "FormattingOptions")

		qb.OrderBy = "SeqNr"

		' Int32
		' SmallInt
		' Money
		'7 = Int32
		'8 = Int16
		'A = Money
		' Double
		' Decimal
		'5 = Double
		'6 = Decimal
		' DateTime
		'2 = DateTime - Time
		'3 = DateTime - Date
		'4 = DateTime - Date and time
		'9 = DateTime - Date and time (ofs)
		' String
		'0 = String
		'1 = String - Upper case
		'E = String - Lower Case
		' Boolean
		'C = Boolean - Check box
		'D = Boolean - Radio buttons
		'B = Boolean - Yes/no
		' Byte
		'BinaryType P/D 

		cfPreventDoubleSpacing.Visible = False


		' Each type narrows the formatting option codes to its own; Integer, for example, allows
		' only 7, 8 and A. Any other type, Byte[] included, hides the formatting options field.
		If DataType.Value = "Integer" Then
			qb.AppendWhere("DatabaseChar", Exact.Data.Operators.In, New Object() {"7", "8", "A"})
		ElseIf DataType.Value = "Double" Then
			qb.AppendWhere("DatabaseChar", Exact.Data.Operators.In, New Object() {"5", "6"})
		ElseIf DataType.Value = "DateTime" Then
			qb.AppendWhere("DatabaseChar", Exact.Data.Operators.In, New Object() {"2", "3", "4", "9"})
		ElseIf DataType.Value = "String" Then
			qb.AppendWhere("DatabaseChar", Exact.Data.Operators.In, New Object() {"0", "1", "E"})
			cfPreventDoubleSpacing.Visible = True
		ElseIf DataType.Value = "Boolean" Then
			qb.AppendWhere("DatabaseChar", Exact.Data.Operators.In, New Object() {"B", "C", "D"})
		Else
			cfFormattingOptions.Visible = False
		End If

		' ListValues receives the SQL text of the query, not its results.
		FormattingOptions.ListValues = qb.SQL

		If DataType.Value <> "Byte[]" Then
			cfBinaryType.Visible = False
			BinaryAction.Value = Nothing
		Else
			With BinaryType
				' The current value is buffered and written back after the P and D items are
				' added, so the chosen binary type is kept.
				Dim bufValue = .Value

				.ListItems.Add(New Exact.Web.UI.Controls.ListItem("P", "Picture", 220))
				.ListItems.Add(New Exact.Web.UI.Controls.ListItem("D", "Document", 7226))
				.AllowEmpty = False

				.Value = bufValue
			End With

		End If


		' The double-spacing field is only visible for String, so for every other type its value
		' is forced to False.
		If Not cfPreventDoubleSpacing.Visible Then
			PreventDoubleSpacing.Value = False
		End If

		btnClose.OnClick = String.Format("document.location='{0}';", bc.ListPage)
	End Sub

End Class
