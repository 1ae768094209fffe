' Lists template documents grouped by document type, with one card section holding one list view
' per type. On load the page checks access, switches its captions and its New link when the Base
' query value is 1, and then builds the lists. Each list view raises Query to load the documents
' of the type stored in its Value, then GetData to draw each row as two links to the document
' viewer. Base or ordinary templates are picked by which flag column of RalnoNoDocumentType must
' equal 1.
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI
Imports Exact.Web.UI.Controls

Public Class RalnoNoTemplateDocumentList
    Inherits Page.Base

    Private urlSub As UrlCreator
    Private strType As String
    Const constRefresh As Integer = 15

    Private Enum Group
        GroupID = 0
        Description
        CatID
        Name
        TotalRec
    End Enum

    Private Enum SubItem
        SubID = 0
        SubCategory
        TotalRec
        Category
    End Enum


    Private Enum DocSumm
        bcID = 0
        bcHid
        bcSubject
        bcStatus
        bcModifiedDate
    End Enum

    ''' <summary>
    ''' Column positions in the array from GetDocumentTypes, in the same order as its Select list.
    ''' </summary>
    Private Enum TypeFields
        ID = 0
        Description
    End Enum

    ''' <summary>
    ''' Column positions in the array from GetDocumentTypeData, matching bd.ID, bd.HID and
    ''' bd.Subject.
    ''' </summary>
    Private Enum DocumentFields
        ID = 0
        HID
        Subject
    End Enum

#Region " Web Form Designer Generated Code "
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.Users
        AppSecurityLevel = 10
    End Sub

#End Region

    ''' <summary>
    ''' True only when the Base query value is exactly "1"; a missing or different value gives
    ''' ordinary templates.
    ''' </summary>
    Private ReadOnly Property IsBaseTemplates As Boolean
        Get
            Return Request.QueryString("Base") = "1"
        End Get
    End Property

    ''' <summary>
    ''' Gives the flag column name that is put into the join conditions; it is always one of two
    ''' fixed literals, never request text.
    ''' </summary>
    Private ReadOnly Property DocumentTypeColumn As String
        Get
            If IsBaseTemplates Then Return "ContainsBaseTemplates"

            Return "ContainsTemplates"
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not General.Security.HasPageAccess(env) Then
            AccessDenied()
        End If
        General.Security.HasWordMergeAccess(env, errmsg)

        ' Base mode sets the same caption on the header and the card container, and the New link
        ' keeps Base=1 so the next page stays in that mode.
        If IsBaseTemplates Then
            hdr.Caption = "Base templates"
            hdr.CaptionID = 421290
            cc.Caption = hdr.Caption
            cc.CaptionID = hdr.CaptionID
            btnNew.navigateURL = "RalnoNoTemplateDocumentNew.aspx?Base=1"
        End If
        ' The lists are built on every load, so each request creates them again with the same
        ' index-based IDs.
        InitLists()
    End Sub

    ''' <summary>
    ''' Returns rows of (TypeID, Description) for the types whose flag column is 1, ordered by
    ''' description.
    ''' </summary>
    Private Function GetDocumentTypes()
        Dim dataQuery As New QueryBuilder(conn)
        dataQuery.Select = "ft.TypeID, ft.Description"
        dataQuery.From = "BacoDiscussionFixedTypes ft"

        dataQuery.AppendFrom(JoinType.Inner, "RalnoNoDocumentType dt", String.Format("dt.LinkID = ft.TypeID and dt.{0} = 1", DocumentTypeColumn))

        dataQuery.OrderBy = "ft.Description"
        Return conn.Query(dataQuery)
    End Function

    Private Function GetDocumentTypeData(ByVal TypeID)
        Dim dataQuery As New QueryBuilder(conn)
        dataQuery.Select = "bd.ID, bd.HID, bd.Subject"
        dataQuery.From = "BacoDiscussions bd"
        dataQuery.AppendFrom(JoinType.Inner, "BacoDiscussionFixedTypes ft", "ft.TypeID = bd.Type")
        dataQuery.AppendFrom(JoinType.Inner, "RalnoNoDocumentType dt", String.Format("dt.LinkID = ft.TypeID and dt.{0} = 1", DocumentTypeColumn))

        ' Filters the discussion type with the TypeID that is passed to conn.Query below, so only
        ' documents of that one type are returned.
        dataQuery.AppendWhereParameter("bd.Type", 1)

        dataQuery.OrderBy = "ft.Description, bd.Subject"
        Return conn.Query(dataQuery, TypeID)
    End Function

    Private Sub InitLists()
        Dim documentTypes = GetDocumentTypes()

        ' When no type qualifies, no card sections are added.
        If Not documentTypes Is Nothing Then
            ' UBound on the two-dimensional result gives the last row index, so three types give
            ' controls csType0 to csType2.
            For intRow As Integer = 0 To UBound(documentTypes)
                Dim cs As New CardSection
                Dim lv As New ListView

                cs.ID = "csType" & intRow
                With lv
                    .ID = "lvType" & intRow
                    .Caption = documentTypes(intRow, TypeFields.Description)
                    .CaptionID = 0
                    .ScrollBar = ListScrollbar.Disabled
                    .ShowPageSize = False
                    ' Keeps the TypeID on the list so that ListViewOnQuery can load the documents
                    ' of this type.
                    .Value = documentTypes(intRow, TypeFields.ID)

                    Dim col As New Controls.ListViewColumn
                    col.ID = "colHID"
                    col.Caption = "ID"
                    col.CaptionID = 0
                    col.Width = "10%"
                    .Columns.Add(col)
                    col = New Controls.ListViewColumn
                    col.ID = "colSubject"
                    col.Caption = "Subject"
                    col.CaptionID = 213
                    col.Width = "90%"
                    .Columns.Add(col)


                    ' All lists share these handlers, and the sender tells which list is asking.
                    AddHandler .Query, AddressOf ListViewOnQuery
                    AddHandler .GetData, AddressOf ListViewOnGetData
                End With
                cs.Controls.Add(lv)

                cc.Controls.Add(cs)
            Next
        End If
    End Sub

    Private Sub ListViewOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lv As ListView = DirectCast(sender, ListView)
        If Not lv Is Nothing Then
            ' The rows are stored on the list so that ListViewOnGetData can draw them later.
            lv.Data = CType(GetDocumentTypeData(lv.Value), Object(,))
        End If
    End Sub

    Private Sub ListViewOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lv As ListView = DirectCast(sender, ListView)
        ' Drawing is skipped when the query gave no array or the list reports zero rows.
        If ((Not lv Is Nothing) AndAlso (Not CType(lv.Data, Object(,)) Is Nothing) AndAlso (lv.Rows <> 0)) Then
            With lv
                Dim i As Integer
                For i = 0 To UBound(CType(.Data, Object(,)))
                    .RowStart(i)
                    ' Both cells link to the same viewer URL, and the HID is shown through
                    ' FormatHumanID.
                    .RowCellRef(FormatHumanID(CStr(CType(.Data, Object(,))(i, DocumentFields.HID))), GetViewDocumentURL(CType(.Data, Object(,))(i, DocumentFields.ID)))
                    .RowCellRef(CStr(CType(.Data, Object(,))(i, DocumentFields.Subject)), GetViewDocumentURL(CType(.Data, Object(,))(i, DocumentFields.ID)))
                    .RowEnd()
                Next i
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds a link to DocView.aspx that carries the document ID as the DocumentID value.
    ''' </summary>
    Private Function GetViewDocumentURL(ByVal ID) As String
        Dim url As New UrlCreator(env)
        url.Ref = "DocView.aspx"
        url.Add("DocumentID", ID)
        Return url.ToString
    End Function

End Class
