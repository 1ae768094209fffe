' An admin-only page that rebuilds the GarlaTorExactTerms table for the languages ticked in a
' checkbox list. The first request fills the list. A postback with nothing ticked shows a warning.
' Otherwise FillLanguages runs five steps in one transaction: empty the table, load standard term
' texts (Source D), overwrite them from Terms (C), add the remaining Terms rows (S), then add
' request field labels (R). A failure rolls back and shows its messages. Otherwise an "Updated"
' notice is shown.
Imports Exact.Common
Imports Exact.Web.UI.Controls
Imports Exact.Data
Imports Exact.Core
Imports System.Text
Imports System.Web.UI

Public Class GarlaTorTermsInit
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents Baco As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Card As Global.Exact.Web.UI.Controls.CardControl
    Protected WithEvents hdr As Global.Exact.Web.UI.Controls.Header
    Protected WithEvents hdrProps As Global.Exact.Web.UI.Controls.HeaderProperties
    Protected WithEvents btnBar As Global.Exact.Web.UI.Controls.ButtonBar
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents btnInit As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents ErrorMsg As Global.Exact.Web.UI.Controls.BCErrorMessages
    Protected WithEvents crLanguages As Global.Exact.Web.UI.Controls.CardRow
    Protected WithEvents ccLanguages As Global.Exact.Web.UI.Controls.CardColumn
    Protected WithEvents csLanguages As Global.Exact.Web.UI.Controls.CardSection
    Protected WithEvents cfLanguages As Global.Exact.Web.UI.Controls.CardField
    Protected WithEvents Languages As Global.Exact.Web.UI.Controls.CheckBoxList

#Region " Properties "
    ''' <summary>
    ''' Upper bound of the id scan in FillStandardTerms, so each selected language costs 65534
    ''' lookups.
    ''' </summary>
    Private Const MAX_TERMID As Int32 = 65534
#End Region 'Variables

#Region " Page_Init / Page_Load "
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        MultiBrowserSupport = True
        ' Non-admins are sent to AccessDenied and Init stops here.
        If Not env.IsAdmin Then
            AccessDenied()
            Exit Sub
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            Me.InitLanguages()
        Else
            ' If nothing is ticked, a mandatory-field warning is added and the list is filled
            ' again before returning, so the table is left untouched.
            If Languages.Value Is Nothing Then
                ErrorMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", cfLanguages.CaptionID, ":" & cfLanguages.Caption))
                ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.Warning
                InitLanguages()
                Exit Sub
            End If
            cfLanguages.Visible = False
            FillLanguages()
            ' FillLanguages reports exceptions into ErrorMsg, so the success notice appears only
            ' when the rebuild raised none.
            If ErrorMsg.Errors.Count = 0 Then
                ErrorMsg.Errors.Add(term.ConstructTerm(26605, "Updated", 990, ":Terms"))
                ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.Information
            End If
        End If
    End Sub

#End Region 'Page_Init / Page_Load

#Region " Init languages "
    Private Sub InitLanguages()
        Dim lDescription As String
        For Each lLanguage As Exact.Common.Language In term.Languages
            If String.IsNullOrWhiteSpace(lLanguage.NativeDescription) Then
                lDescription = lLanguage.Description
            Else
                lDescription = String.Format("{0} ({1})", lLanguage.NativeDescription, lLanguage.Description)
            End If
            ' Each item's value is the language code, which GetSelectedLanguages reads back. A
            ' native name "N" with description "D" is shown as "N (D)".
            Languages.ListItems.Add(New Exact.Web.UI.Controls.ListItem(lLanguage.Code, lDescription, 0))
        Next
        ' Preselects the current user's language.
        Languages.ValidationDefault = term.Language
    End Sub
#End Region

#Region " Fill languages "
    ''' <summary>
    ''' Maps each ticked language code to a Term bound to that language. The Term is later read by
    ''' id in FillStandardTerms.
    ''' </summary>
    Private Function GetSelectedLanguages() As Dictionary(Of String, Exact.Core.Term)
        Dim selectedLangues As New Dictionary(Of String, Exact.Core.Term)
        For Each lhListItem As Object In Languages.Value
            selectedLangues.Add(CStr(lhListItem), New Term(env, CStr(lhListItem), term.SystemLanguage, False))
        Next
        Return selectedLangues
    End Function
    Private Sub ClearLanguagesTable()
        ' Only the table is set on the builder, so every row of GarlaTorExactTerms is removed
        ' before the refill.
        Dim q As New DeleteBuilder(Me.conn)
        q.Table = "GarlaTorExactTerms"
        conn.Exec(q, Nothing, EDLQueryOptions.None, Nothing, -1)
    End Sub
    Private Sub FillStandardTerms(ByRef selectedLangues As Dictionary(Of String, Exact.Core.Term))
        Dim qInsert As New InsertBuilder(Me.conn)
        qInsert.Table = "GarlaTorExactTerms"
        ' The numbers give the positional order, matching the value array passed per row below.
        qInsert.AppendParameter("ID", 1)
        qInsert.AppendParameter("LanguageCode", 2)
        qInsert.AppendParameter("Description", 3)
        qInsert.AppendParameter("Source", 4)

        Dim lLanguageCode As String
        For Each lLanguage In selectedLangues
            lLanguageCode = lLanguage.Key
            For lIndex As Int32 = 1 To MAX_TERMID
                ' An id with no text returns "" and is skipped.
                Dim lDescription As String = lLanguage.Value.String(lIndex, "")
                If lDescription.Length > 0 Then
                    ' A 300-character text, for example, keeps its first 255 characters.
                    If lDescription.Length > 255 Then
                        lDescription = lDescription.Substring(0, 255)
                    End If
                    conn.Exec(qInsert, New Object() {lIndex, lLanguageCode, lDescription, "D"}, EDLQueryOptions.None, Nothing, -1)
                End If
            Next
        Next
    End Sub
    Private Sub UpdateCustomizedTerms()
        Dim lQueryText As New StringBuilder()
        lQueryText.AppendLine("update GarlaTorExactTerms")
        ' The join is on ID and LanguageCode, so only rows already inserted by FillStandardTerms
        ' change, and they become Source C. A null Description in Terms leaves the standard text
        ' in place.
        lQueryText.AppendLine("set Description = t.Description, Source = 'C'")
        lQueryText.AppendLine("from Terms t")
        lQueryText.AppendLine("where GarlaTorExactTerms.ID = t.ID and GarlaTorExactTerms.LanguageCode = t.LanguageCode and t.Description is not null")
        conn.ExecUnsecure(lQueryText.ToString, Nothing, EDLQueryOptions.None, Nothing, -1)
        lQueryText = Nothing
    End Sub
    Private Sub InsertCustomTerms(ByRef selectedLangues As Dictionary(Of String, Exact.Core.Term))
        Dim lQueryText As New StringBuilder()
        lQueryText.AppendLine("insert into GarlaTorExactTerms(ID, LanguageCode, Description, Source)")
        lQueryText.AppendLine("select t.ID, t.LanguageCode, Description, 'S' as Source")
        lQueryText.AppendLine("from Terms t")
        ' Rows whose ID and language already exist are skipped, so standard and customized rows
        ' take precedence.
        lQueryText.AppendLine("where not exists(select * from GarlaTorExactTerms g where g.ID = t.ID and g.LanguageCode = t.LanguageCode)")

        Dim lLanguageWhere As New System.Text.StringBuilder
        Dim lParamsValue As New List(Of Object)
        For Each lLanguage In selectedLangues
            lParamsValue.Add(lLanguage.Key)
            If lLanguageWhere.Length > 0 Then
                lLanguageWhere.Append(" or ")
            End If
            ' Placeholders are numbered by list count. Two languages give "t.LanguageCode = @P1 or
            ' t.LanguageCode = @P2", with values in the same order.
            lLanguageWhere.Append(" t.LanguageCode = @P" & lParamsValue.Count.ToString)
        Next
        ' FillLanguages exits on an empty selection, so this OR list always has at least one
        ' condition.
        lQueryText.AppendLine("and (" & lLanguageWhere.ToString & ")")
        conn.ExecUnsecure(lQueryText.ToString, lParamsValue.ToArray, EDLQueryOptions.None, Nothing, -1)
        lQueryText = Nothing
    End Sub
    Private Sub InsertRequestTerms(ByRef selectedLangues As Dictionary(Of String, Exact.Core.Term))
        Dim lLanguageCode As String
        For Each lLanguage In selectedLangues
            lLanguageCode = lLanguage.Key

            Dim lQueryText As New StringBuilder()
            lQueryText.AppendLine("insert into GarlaTorExactTerms(ID, LanguageCode, Description, Source)")
            ' One query per language. The XML query takes the lang element whose code equals @P1
            ' and casts its text to varchar(255).
            lQueryText.AppendLine("select l.TermID, @P1 as LanguageCode, cast(xmlvalue.query(N'for $d in /langs/lang[@code=sql:variable(""@P1"")] return data($d)') as varchar(255)) as Description, 'R' as Source")
            lQueryText.AppendLine("from RequestFieldLabels l")
            lQueryText.AppendLine("where not exists(select * from GarlaTorExactTerms g where g.ID = l.TermID and g.LanguageCode = @P1)")
            ' Only positive TermIDs not already present for that language are added, so R rows
            ' never replace D, C or S rows.
            lQueryText.AppendLine("and l.TermID > 0")
            conn.ExecUnsecure(lQueryText.ToString, New Object() {lLanguageCode}, EDLQueryOptions.None, Nothing, -1)
            lQueryText = Nothing
        Next
    End Sub

    Private Sub FillLanguages()
        Dim selectedLangues = GetSelectedLanguages()
        ' With no selection the existing table content is kept.
        If selectedLangues.Count = 0 Then Exit Sub

        Dim lTransaction As EDLTransaction
        ' All five steps share this transaction and commit together. The order matters: the clear
        ' must come first, the update only touches rows the standard load inserted, and each later
        ' insert skips keys already present.
        lTransaction = conn.CreateTransaction(System.Data.IsolationLevel.ReadUncommitted)
        Try
            ClearLanguagesTable()
            FillStandardTerms(selectedLangues)
            UpdateCustomizedTerms()
            InsertCustomTerms(selectedLangues)
            InsertRequestTerms(selectedLangues)
            lTransaction.Commit()
        Catch ex As Exception
            lTransaction.Rollback()
            ErrorMsg.Errors.Add(ex.Message)
            If ex.InnerException IsNot Nothing Then
                ErrorMsg.Errors.Add(ex.InnerException.Message)
            End If
        End Try
    End Sub
#End Region

End Class
