' Lets a user choose which employee and manager fields of a definition are marked in use, and
' saves the choice back. ListEnvVarsOnQuery loads the candidate rows and hides HR free fields that
' the current user's company leaves unset. ListEnvVarsOnGetData then renders those rows grouped by
' level, with a checkbox keyed by each row's ID. On postback, Page_Load reads the checked IDs from
' cCheck and sets InUse on those rows. It then clears InUse on the other rows of the same DefID
' and signals the page to close through DoClose.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports Exact.Data
Imports Exact.Repository
Imports System.Collections.Generic
Imports Exact.Common
Imports Exact.Core
Imports System.Linq

Public Class RalnoNoDefinitionEnvVars
    Inherits Base

    Private Const PAGE_EDIT As String = "RalnoNoDefinition.aspx"

    ''' <summary>
    ''' Column positions in ListEnvVars.Data. They must match the select order of the last query in
    ''' ListEnvVarsOnQuery, so a change to one needs the same change to the other.
    ''' </summary>
    Private Enum Fields As Integer
        ID = 0
        DefID = 1
        ColumnName = 2
        DisplayName = 3
        DisplayNameTermID = 4
        Level = 5
        InUse = 6
    End Enum

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.HRM
        AppSecurityLevel = 10
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Rights are checked first, ahead of any postback saving.
        If Not General.Security.HasDefinitionEditRights(env) Then Me.AccessDenied()

        Try
            'Check if user has access to Word Merge at top-level of the definition pages
            General.Security.HasWordMergeAccess(env, errmsg)

            If Me.IsPostBack Then
                If Not cCheck.Value Is Nothing Then
                    Dim envVars As New BusinessComponent(env, "RalnoNoDefEnvVars")
                    ' Each posted value is a row ID emitted by cCheck.RowCellCheck in
                    ' ListEnvVarsOnGetData. The DefID comparison keeps a posted ID that belongs to
                    ' another definition from being flagged.
                    For Each envVarID As Object In cCheck.Value
                        envVars.Edit(envVarID)

                        If envVars.Prop("DefID").Value = DefID.Value Then
                            envVars.Prop("InUse").Value = "1"
                            envVars.Update()
                        End If
                    Next

                    'Reset flag for environment variables which have been disabled by user in current session
                    Dim reset As New UpdateBuilder(conn)
                    reset.Table = "RalnoNoDefEmployeeFields"
                    reset.AppendSetValue("InUse", 0)
                    reset.AppendWhere("DefID", DefID.Value)
                    ' Clears InUse on every row of this definition whose ID was not checked, so
                    ' unticking a box takes effect. For example, with rows 4, 7 and 9 and boxes 4
                    ' and 9 checked, only row 7 is reset.
                    reset.AppendWhere("ID", Operators.NotIn, cCheck.Value)
                    conn.Exec(reset)
                Else
                    ' When nothing is checked, every row of the definition is reset to not in use.
                    Dim reset As New UpdateBuilder(conn)
                    reset.Table = "RalnoNoDefEmployeeFields"
                    reset.AppendSetValue("InUse", 0)
                    reset.AppendWhere("DefID", DefID.Value)
                    conn.Exec(reset)
                End If
                ' Reached only when no exception was raised, because an error jumps straight to
                ' the Catch block.
                DoClose.Value = 1
            End If
        Catch ex As Exception
            ' Errors are shown through errmsg rather than rethrown.
            errmsg.Mode = BCErrorMessages.BCErrorMessagesMode.Errors
            errmsg.Errors.Add(ex.Message)
        End Try

        If Not Me.ReadOnly Then
            If bc.Action = BCDataSourceAction.AssignUpdate OrElse bc.Action = BCDataSourceAction.AssignInsert Then
                If bc.Errors.Count = 0 Then
                End If
            End If
        End If
    End Sub

    Protected Sub ListEnvVarsOnQuery(sender As Object, e As System.EventArgs)
        ' The 20 HR free field names. The same string is both selected and split, so index jFld of
        ' the result lines up with HRFreeFields(jFld).
        Dim jFields As String = "TextField1, TextField2, TextField3, TextField4, TextField5, DateField1, DateField2, DateField3, DateField4, DateField5, NumberField1, NumberField2, NumberField3, NumberField4, NumberField5, YesNoField1, YesNoField2, YesNoField3, YesNoField4, YesNoField5"
        Dim isUsed As New Dictionary(Of String, Boolean)
        Dim HRFreeFields() As String = jFields.Split(","c)
        Dim isUsedInCS As New List(Of String)
        Dim result As Object = Nothing

        'Retrieve free field usage information
        Dim q As New QueryBuilder(conn)
        q.AppendSelect(jFields)
        q.AppendFrom("HRFreeFields hff")
        q.AppendFrom(JoinType.Default, "humres h", "h.comp = hff.CompanyNr")
        q.AppendWhere("TableName", "humres")
        q.AppendWhereParameter("h.res_id")
        ' Reads the HRFreeFields row for the company of the current user's resource, with one
        ' value per selected column.
        result = conn.Query(q, env.ResourceID, EDLQueryOptions.NoData)

        If Not result Is Nothing Then
            For jFld As Integer = 0 To UBound(result)
                ' Trim removes the space that follows each comma. A free field counts as used when
                ' its value for the company is not Nothing.
                isUsed.Add(HRFreeFields(jFld).Trim, Not IsNothing(result(jFld)))
            Next
        End If

        'Get Environment Variables in use by child processes of current definition
        Dim q2 As New QueryBuilder(conn)
        q2.AppendSelect("DisplayName")
        q2.AppendFrom("RalnoNoDefEmployeeFields")
        q2.AppendWhereParameter("DefID")
        result = conn.Query(q2, DefID.Value, EDLQueryOptions.Distinct)

        ' Display names that match a free field are kept only when that field is used. Any other
        ' display name is always kept.
        For Each res As Object In result
            If isUsed.ContainsKey(res.ToString) Then
                If isUsed(res.ToString) Then isUsedInCS.Add(res.ToString)
            Else
                isUsedInCS.Add(res.ToString)
            End If
        Next

        'Get list of Environment Variables in list used in definition
        Dim q3 As New QueryBuilder(conn)
        q3.AppendSelect("ID, DefID, ColumnName, DisplayName, DisplayNameTermID, Level, InUse")
        q3.From = "RalnoNoDefEmployeeFields"
        q3.OrderBy = "Level, ColumnName"
        ' Ordering by Level groups the rows, so ListEnvVarsOnGetData can print each level header
        ' once.
        q3.AppendWhere("DisplayName", Operators.In, isUsedInCS.ToArray)
        q3.AppendWhereParameter("DefID")
        ListEnvVars.Data = CType(conn.Query(q3, DefID.Value), Object(,))
    End Sub

    Protected Sub ListEnvVarsOnGetData(sender As Object, e As System.EventArgs)
        ' Level of the previous row. It starts empty, so a first row with level E or M gets its
        ' header.
        Dim currLev As String = ""

        With ListEnvVars
            For r As Integer = 0 To .Rows - 1
                .RowStart(r)

                'Create level header
                If currLev = ListEnvVars.Data(r, Fields.Level) Then
                    .RowCellSpace(1, "")
                ElseIf ListEnvVars.Data(r, Fields.Level) = "E" Then
                    .RowCellTerm(9551, "Employee")
                ElseIf ListEnvVars.Data(r, Fields.Level) = "M" Then
                    .RowCellTerm(29906, "Manager")
                End If
                currLev = ListEnvVars.Data(r, Fields.Level)

                .RowCell(ListEnvVars.Data(r, Fields.ColumnName), "", True)
                ' Passes DisplayNameTermID together with DisplayName, the same term-plus-text
                ' pattern the level headers use.
                .RowCellTerm(ListEnvVars.Data(r, Fields.DisplayNameTermID), ListEnvVars.Data(r, Fields.DisplayName))

                ' The row ID is the checkbox value that returns in cCheck.Value on postback, and
                ' InUse sets the initial tick.
                If CBool(ListEnvVars.Data(r, Fields.InUse)) Then
                    cCheck.RowCellCheck(True, ListEnvVars.Data(r, Fields.ID))
                Else
                    cCheck.RowCellCheck(False, ListEnvVars.Data(r, Fields.ID))
                End If

                .RowEnd()
            Next
        End With

    End Sub

    ''' <summary>
    ''' Builds a link to PAGE_EDIT carrying BCAction=1 and the given ID. For example, ID 5 yields
    ''' BCAction=1 and ID=5.
    ''' </summary>
    Private Function GetEditURL(ByVal ID As Object) As String
        Dim creator As New UrlCreator(env)

        creator.Ref = PAGE_EDIT
        creator.Add("BCAction", 1)
        creator.Add("ID", ID)

        Return creator.ToString()
    End Function

End Class
