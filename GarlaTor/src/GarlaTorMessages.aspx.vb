' Shows the GarlaTorMessages table in a sortable list, filtered by active flag, description and
' modification range. When the list queries, GetData builds and runs the select, and the result is
' stored as a two-dimensional array in ListDefinitions.Data. When the list fills, each row is
' written cell by cell, with columns read by their Fields positions. Admins also see the new
' button and get description cells that link to an edit page built by GetEditURL. Option Compare
' Text makes string comparisons, including the sort-column Select Case, ignore case.
Option Compare Text

Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls
Imports Exact.Web.UI.Page

Partial Public Class GarlaTorMessages
    Inherits Base

#Region "EnumFields"

    ''' <summary>
    ''' Each value indexes the second dimension of the result array, so the order must match the
    ''' AppendSelect column list. For example, Description = 1 reads column 1 of a row.
    ''' </summary>
    Private Enum Fields
        ID
        Description
        Message
        Active
        StartDate
        EndDate
        SysCreated
        SysModified
    End Enum
#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Put user code to initialize the page here
        MultiBrowserSupport = True
        AppUserLicenseType = UserLicenseType.Bgn
        AppSecurityLevel = 10
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Put user code to initialize the page here
        btnNew.Visible = env.IsAdmin
    End Sub

#Region "List Events"

    Private Function GetData() As Object
        Dim qb As New QueryBuilder(conn)
        With qb
            ' select
            .AppendSelect("ID, Description, Message, Active, StartDate, EndDate, SysCreated, SysModified")
            ' from
            .From = "GarlaTorMessages"
            ' where
            If Not FilterActive.Value Is Nothing Then
                ' A filter is added only when its control holds a value, so an empty filter leaves
                ' that column unrestricted.
                .AppendWhere("Active", FilterActive.Value)
            End If
            If Not Description.Value Is Nothing Then
                .AppendWhere("Description", CType(DescriptionOperator.Value, Operators), Description.Value)
            End If
            If Not Modified.Value Is Nothing Then
                ' The modified filter uses the control's from and to bounds.
                .AppendWhere("Sysmodified", Modified.ValueFrom, Modified.ValueTo)
            End If
            ' order by 
            Select Case ListDefinitions.SortColumn
                Case "colDescription"
                    .AppendOrderBy("Description", ListDefinitions.SortDescending)
                Case "colMessage"
                    .AppendOrderBy("Message", ListDefinitions.SortDescending)
                Case "colActive"
                    .AppendOrderBy("Active", ListDefinitions.SortDescending)
                Case "colStartDate"
                    .AppendOrderBy("StartDate", ListDefinitions.SortDescending)
                Case "colEndDate"
                    .AppendOrderBy("EndDate", ListDefinitions.SortDescending)
                Case "colCreated"
                    .AppendOrderBy("Syscreated", ListDefinitions.SortDescending)
                ' An empty or unrecognised sort column falls back to Sysmodified, still in the
                ' direction given by SortDescending.
                Case Else
                    .AppendOrderBy("Sysmodified", ListDefinitions.SortDescending)
            End Select
        End With
        Return conn.Query(qb, Nothing, EDLQueryOptions.None, Nothing, -1)
    End Function

    Protected Sub ListDefinitionsOnQuery(ByVal sender As Object, ByVal e As EventArgs)
        ' The cast requires the query to return a two-dimensional array of rows by columns, which
        ' the fill handler indexes.
        ListDefinitions.Data = CType(GetData(), Object(,)) 'ListDefinitions is always sorterbaar
    End Sub

    Protected Sub ListDefinitionsOnGetData(ByVal sender As Object, ByVal e As EventArgs)
        'fill list using dataview
        With ListDefinitions
            Dim i As Integer
            ' Cells must be added in the same order as the list's columns for every row. With zero
            ' rows nothing is written.
            For i = 0 To .Rows - 1
                .RowStart(i)
                If env.IsAdmin Then
                    ' Only admins get a link, built from that row's ID, to the edit page.
                    .RowCellRef(CStr(CType(.Data, Object(,))(i, Fields.Description)), GetEditURL(CType(.Data, Object(,))(i, Fields.ID)), "", "")
                Else
                    .RowCell(CStr(CType(.Data, Object(,))(i, Fields.Description)), "", True)
                End If
                .RowCell(CStr(CType(.Data, Object(,))(i, Fields.Message)), "", False)
                .RowCellCheck(CBool(CType(.Data, Object(,))(i, Fields.Active)), Checkmark.X, "")
                .RowCellDate(CDate(CType(.Data, Object(,))(i, Fields.StartDate)), DateTimeFormat.Date, "")
                .RowCellDate(CDate(CType(.Data, Object(,))(i, Fields.EndDate)), DateTimeFormat.Date, "")
                .RowCellDate(CDate(CType(.Data, Object(,))(i, Fields.SysCreated)), DateTimeFormat.Time, "")
                .RowCellDate(CDate(CType(.Data, Object(,))(i, Fields.SysModified)), DateTimeFormat.Time, "")
                .RowEnd()
            Next
        End With
    End Sub


#End Region

    Private Function GetEditURL(ByVal ID As Object) As String
        Dim urlCreator As New UrlCreator(Me.env)
        With urlCreator
            .Ref = "GarlaTorMessage.aspx"
            ' Edit is passed as its integer value together with the record ID, so the target page
            ' knows which record to open and in which mode.
            .Add("BCAction", CInt(BusinessComponent.ListFunctions.Edit))
            .Add("ID", ID)
        End With
        Return urlCreator.ToString
    End Function

End Class
