' Serves an admin-only page that sets up request types. It fills a role combo box and a category
' combo box from the database, then preselects both from the absence type whose ID is stored in a
' setting. On postback it checks that both boxes hold a value before building the field
' definitions for a dossier request and a signer request. Page_Init sets the base page's
' requirements before Page_Load runs. Load always runs InitUI before GenerateRequestTypes, so the
' list items and defaults are in place before validation reads them. Validation results collect in
' the shared ErrorMsg.Errors collection. GenerateRequestType writes a new RequestType record that
' uses the role chosen in the role box.
Imports SelmeRo.Synergy.General
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Repository
Imports Exact.Web.UI.Controls

Public Class SelmeRoRequestType
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Absence type IDs read from settings in InitUI; they are 0 when the setting is absent,
    ''' because 0 is the default passed to env.Setting.
    ''' </summary>
    Private RequestType_Dossier As Integer, RequestType_Signee As Integer

    ''' <summary>
    ''' These run in Init, so the base page holds these requirements before Page_Load performs its
    ''' own access and licence checks.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        ' The numeric values are cast straight to the framework's enum types; their meaning lives
        ' in those types, not here.
        MyBase.AppSecurityLevel = 10
        MyBase.AppUserLicenseType = CType(10, UserLicenseType)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Both conditions must hold: the user needs the licensed role and must also be an admin.
        ' Because OrElse short-circuits, IsAdmin is only evaluated when the role check succeeds.
        If Not env.IsUserInRole(CType(93, LicensedRole), "", "", 3) OrElse Not env.IsAdmin Then
            MyBase.AccessDenied()
        End If
        ' A missing licence does not deny access. It only makes the page read-only, and the rest
        ' of Load still runs with ErrorMsg passed to the check.
        If Not General.Validators.SelmeRoIsLicensed(env, ErrorMsg) Then
            MyBase.ReadOnly = True
        End If

        ' Order matters: InitUI fills the combo boxes and sets their defaults, and
        ' GenerateRequestTypes then validates those values.
        InitUI()
        GenerateRequestTypes()

    End Sub


#Region " Roles "
    ''' <summary>
    ''' Column positions in the HrRoleDefs query result, matching its Select list "ID, Description,
    ''' Type" in that order.
    ''' </summary>
    Private Enum RolesFields
        ID = 0
        Description = 1
        Type = 2
    End Enum
#End Region

#Region " Category "
    ''' <summary>
    ''' Column positions in the AbsenceMainTypes query result. Only ID and Description are read.
    ''' Index 2 in that query is DescriptionTermID.
    ''' </summary>
    Private Enum CategoryFields
        ID = 0
        Description = 1
        Type = 2
    End Enum
#End Region

#Region "InitUI"

    ''' <summary>
    ''' Runs on every Load, first load and postback alike. The boxes are filled before defaults are
    ''' assigned, so RequestCategory and RequestRole already carry their list items when their Value
    ''' is set.
    ''' </summary>
    Private Sub InitUI()
        'Populate pulldowns
        PopulateRoleComboBox()
        PopulateCategoryComboBox()

        'Default? SelmeRo - Absence Types
        RequestType_Dossier = CInt(env.Setting(CType(0, SettingType), "AlreTorSelmeRoReqTypeDossier", 0))
        ' Both settings fall back to 0, and the check below treats any value of 0 or less as "no
        ' absence type configured", which skips the query.
        RequestType_Signee = CInt(env.Setting(CType(0, SettingType), "AlreTorSelmeRoReqTypeSigner", 0))
        If RequestType_Dossier > 0 Then
            Dim qbb As New QueryBuilder(conn)
            ' IsNull is the SQL fallback: the role column yields ApproveRole, or RealizeRole when
            ' ApproveRole is NULL. Result index 0 is MainType and index 1 is that role.
            qbb.Select = "MainType, IsNull(ApproveRole, RealizeRole)"
            qbb.From = "AbsenceTypes"
            qbb.AppendWhereParameter("ID", 1)
            ' The ID filter gets its value from RequestType_Dossier, passed as the query argument.
            ' The result is indexed as a single row: AbsenceType(0) and AbsenceType(1).
            Dim AbsenceType As Object = conn.Query(qbb, RequestType_Dossier, CType(32, EDLQueryOptions))

            ' Nothing means no absence type row has that ID, so both boxes keep whatever they had.
            If AbsenceType IsNot Nothing Then
                RequestCategory.Value = AbsenceType(0)
                ' The role can be missing even when the row exists, for example if both role
                ' columns are NULL. In that case only the category is preselected.
                If AbsenceType(1) IsNot Nothing Then
                    RequestRole.Value = AbsenceType(1)
                End If
            End If
        End If
    End Sub

#End Region

#Region " Generate "
    ''' <summary>
    ''' Does nothing on the first load. On postback it stops when validation reports any error, so
    ''' the field lists below are only built once both a role and a category are chosen.
    ''' </summary>
    Private Sub GenerateRequestTypes()
        If Not Me.IsPostBack Then
            Return
        ElseIf Not ValidateSettings() Then
            Return
        End If

        Dim Category As Integer
        ' A negative value comes from the "Create new" item (-1) added in
        ' PopulateCategoryComboBox. Group header items added by PopulateComboBox also carry -1, so
        ' picking a header lands here too. In that case Category stays 0. Example: "Create new"
        ' gives -1 → this branch; an existing main type with ID 4 gives Category = 4.
        If RequestCategory.Value < 0 Then
            ' Create new!
        Else
            Category = CInt(RequestCategory.Value)
        End If

        GetFieldsForDossier()
        GetFieldsForSigner()

    End Sub
    ''' <summary>
    ''' Adds one RequestType record through the business component and returns its ID. The selected
    ''' role is copied into ApproveRole, ProcessRole and RealizeRole. Every role level is set to 3
    ''' and every company origin to 1. The description is fixed, and only MainType varies, by
    ''' argument.
    ''' </summary>
    Private Function GenerateRequestType(ByVal MainType As Integer) As Integer
        Dim bc = New Exact.Repository.BusinessComponent(env, "RequestType")
        bc.AddNew()

        bc.Prop("Approver").Value = 0
        bc.Prop("ApproveRole").Value = RequestRole.Value
        bc.Prop("ApproveRoleCompanyOrigin").Value = 1
        bc.Prop("ApproveRoleLevel").Value = 3
        bc.Prop("AssignOwnershipForApproval").Value = 0
        bc.Prop("AssignOwnershipForProcessing").Value = 0
        bc.Prop("AssignOwnershipForProcessing").Value = 0
        bc.Prop("AssignRemarkForApproval").Value = 0
        bc.Prop("AssignRemarkForProcessing").Value = 0
        bc.Prop("AssignRemarkForRealization").Value = 0
        bc.Prop("AssignRemarkForRealization").Value = True
        bc.Prop("CreateEmployee").Value = 1
        bc.Prop("CreateManager").Value = 0
        bc.Prop("Description").Value = "SelmeRo - Dossier"
        bc.Prop("EditRoleCompanyOrigin").Value = 1
        bc.Prop("EditRoleLevel").Value = 3
        bc.Prop("MainType").Value = MainType
        bc.Prop("ProcessRole").Value = RequestRole.Value
        bc.Prop("ProcessRoleLevel").Value = 3
        bc.Prop("RealizeRole").Value = RequestRole.Value
        bc.Prop("RealizeRoleCompanyOrigin").Value = 1
        bc.Prop("RealizeRoleLevel").Value = 3
        bc.Prop("ReopenCompleted").Value = 0
        bc.Prop("ReopenRoleCompanyOrigin").Value = 1
        bc.Prop("ReopenRoleLevel").Value = 3
        bc.Prop("RoleCompanyOrigin").Value = 1
        ' Update writes the record. ID is read only after this, once the record has been saved.
        bc.Update()

        Return bc.Prop("ID").Value
    End Function
#End Region

#Region "Generic_Validations"
    ''' <summary>
    ''' Both controls are always validated, without short-circuiting, so a single postback flags
    ''' every empty box at once. The result depends on ErrorMsg.Errors rather than on
    ''' ValidateSetting's return values, so any error already in that collection, from whatever
    ''' source, also makes this return False.
    ''' </summary>
    Private Function ValidateSettings() As Boolean
        ValidateSetting(cfRequestRole, RequestRole)
        ValidateSetting(cfRequestCategory, RequestCategory)

        Return ErrorMsg.Errors.Count = 0
    End Function

    ''' <summary>
    ''' A value counts as missing when it is Nothing or its text is empty after TrimEnd. Example: "
    ''' " trims to "", length 0, so it is missing. "-1" from the "Create new" item passes. A failure
    ''' marks the control invalid and builds a mandatory-field message from the card field's
    ''' caption. The same text is also added to ErrorMsg.Errors, which is what ValidateSettings
    ''' counts.
    ''' </summary>
    Private Function ValidateSetting(ByRef cf As Exact.Web.UI.Controls.CardField, ByRef inp As Exact.Web.UI.Controls.BaseValidatedControl) As Boolean
        With inp
            ' Check for CTRL value
            If .Value Is Nothing OrElse Len(.Value.ToString.TrimEnd) = 0 Then
                .Valid = False
                .ValidationError = term.ConstructTerm(1795, "Mandatory", cf.CaptionID, ":" & cf.Caption)
                ErrorMsg.Errors.Add(.ValidationError)
                Return False
            End If
            Return True
        End With
    End Function

    ''' <summary>
    ''' Loads role definitions of type 0 and 1, ordered by Type and then Description. It splits them
    ''' into user-defined roles (type 0) and system roles (type 1), then writes the system group
    ''' first, each group under its own header item. The boxes are cleared first, so repeated loads
    ''' on postback do not stack duplicate items.
    ''' </summary>
    Private Sub PopulateRoleComboBox()
        Dim qry As New QueryBuilder(conn)
        qry.Select = "ID, Description, Type"
        qry.From = "HrRoleDefs"
        qry.Where = "Type in (0, 1)"
        qry.OrderBy = "Type, Description"

        Dim cmbs As New List(Of Exact.Web.UI.Controls.ComboBox) From {
            RequestRole
        }

        For Each cmb As Exact.Web.UI.Controls.BaseValidatedListControl In cmbs
            cmb.ListItems.Clear()
        Next

        ' When the query returns Nothing, the box is left empty after the clear above.
        Dim Data = conn.Query(qry)
        If Data IsNot Nothing Then
            Dim RoleSystem As New Dictionary(Of Integer, String), RoleUser As New Dictionary(Of Integer, String)
            ' Data is a two-dimensional array of rows by columns, and UBound gives the last row
            ' index. Example: three rows give 0 To 2.
            For i As Integer = 0 To UBound(Data)
                ' The Where clause only admits types 0 and 1, so the Else branch is not reached
                ' with this query.
                If Data(i, RolesFields.Type) = 0 Then
                    ' Dictionary.Add throws on a repeated key, so each role ID must appear only
                    ' once in the result.
                    RoleUser.Add(Data(i, RolesFields.ID), Data(i, RolesFields.Description))
                ElseIf Data(i, RolesFields.Type) = 1 Then
                    RoleSystem.Add(Data(i, RolesFields.ID), Data(i, RolesFields.Description))
                Else
                    ' unknown roletype
                End If
            Next
            ' PopulateComboBox skips an empty dictionary, so a group with no roles gets no header
            ' either.
            For Each cmb In cmbs
                PopulateComboBox(cmb, RoleSystem, "System roles", 37474)
                PopulateComboBox(cmb, RoleUser, "User-defined roles", 37475)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lists every absence main type by description. The box offers a "Create new" group holding
    ''' the single value -1, followed by an "Existing" group with the stored types. When the query
    ''' returns Nothing, even the "Create new" item is not added, because it sits inside the same
    ''' If.
    ''' </summary>
    Private Sub PopulateCategoryComboBox()
        Dim qry As New QueryBuilder(conn)
        qry.Select = "ID, Description, DescriptionTermID"
        qry.From = "AbsenceMainTypes"
        qry.OrderBy = "Description"

        Dim cmbs As New List(Of Exact.Web.UI.Controls.ComboBox) From {
            RequestCategory
        }

        For Each cmb In cmbs
            cmb.ListItems.Clear()
        Next

        Dim Data = conn.Query(qry)
        If Data IsNot Nothing Then
            Dim Category As New Dictionary(Of Integer, String), CategoryNEW As New Dictionary(Of Integer, String)
            ' -1 is the marker GenerateRequestTypes treats as "create new". term.String supplies
            ' the localized caption, with the given text as its fallback.
            CategoryNEW.Add(-1, term.String(34794, "Create new"))
            For i As Integer = 0 To UBound(Data)
                ' As with roles, a repeated ID would make Add throw.
                Category.Add(Data(i, CategoryFields.ID), Data(i, CategoryFields.Description))
            Next
            For Each cmb In cmbs
                PopulateComboBox(cmb, CategoryNEW, "New", 1355)
                PopulateComboBox(cmb, Category, "Existing", 22)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends one header item followed by one item per dictionary entry. A Nothing or empty
    ''' dictionary adds nothing, not even the header. The header always has value -1 and carries
    ''' HeaderID as its caption term, while entry items carry CaptionID 0 and their dictionary text.
    ''' </summary>
    Private Sub PopulateComboBox(ByRef cmb As Exact.Web.UI.Controls.ComboBox, ByRef data As Dictionary(Of Integer, String), ByVal Header As String, ByVal HeaderID As Integer)
        If data Is Nothing OrElse data.Count = 0 Then
            Return
        End If

        ' Style 1 marks the header item and style 2 the selectable items below it.
        cmb.ListItems.Add(AddListItem(-1, HeaderID, Header, CType(1, ListItemStyles)))
        For Each item In data
            cmb.ListItems.Add(AddListItem(item.Key, 0, item.Value, CType(2, ListItemStyles)))
        Next
    End Sub
    ''' <summary>
    ''' Builds a list item from a value, caption term ID, text and style. A Nothing text becomes an
    ''' empty string, so the caption is never Nothing.
    ''' </summary>
    Private Function AddListItem(ByVal val As Integer, ByVal termID As Integer, ByVal termText As String, ByVal listItemStyle As ListItemStyles) As Exact.Web.UI.Controls.ListItem
        If termText Is Nothing Then termText = ""
        Return New Exact.Web.UI.Controls.ListItem() With {.Value = val, .Caption = termText, .CaptionID = termID, .ListItemStyle = listItemStyle}
    End Function
#End Region

#Region "RequestFields"

    ''' <summary>
    ''' In-memory description of one field on a request form. Columns is 1 or 2 in the lists below.
    ''' One-column fields appear in pairs: the first has InFront True and the second InFront False,
    ''' as with "Send at" / "on". Separate flags give visibility for six statuses, and editability
    ''' and mandatoriness for five of them. The typed Default_* properties and DefaultOption hold
    ''' initial values. Selection holds an SQL condition, and SelectionValues a semicolon-separated
    ''' choice list whose entries are comma-separated value, label and sometimes a third number.
    ''' </summary>
    Private Class RequestField
        Public Property ID As Integer
        Public Property Columns As Integer
        Public Property InFront As Boolean

        ''' <summary>
        ''' Both stay 0 except on the section heading entries (ID 92), which set them.
        ''' </summary>
        Public Property TextColour As Integer = 0
        Public Property FontStyle As Integer = 0

        Public Property Visible_New As Boolean
        Public Property Visible_Open As Boolean
        Public Property Visible_Approved As Boolean
        Public Property Visible_Realized As Boolean
        Public Property Visible_Processed As Boolean
        Public Property Visible_Rejected As Boolean

        Public Property Edit_Open As Boolean
        Public Property Edit_Approved As Boolean
        Public Property Edit_Realized As Boolean
        Public Property Edit_Processed As Boolean
        Public Property Edit_Rejected As Boolean

        Public Property Mandatory_Open As Boolean
        Public Property Mandatory_Approved As Boolean
        Public Property Mandatory_Realized As Boolean
        Public Property Mandatory_Processed As Boolean
        Public Property Mandatory_Rejected As Boolean

        ''' <summary>
        ''' Default_String starts as an empty string, while the nullable defaults start as Nothing
        ''' to mean "no default of that type".
        ''' </summary>
        Public Property Default_String As String = ""
        Public Property Default_Date As DateTime?
        Public Property Default_Integer As Integer?
        Public Property Default_Double As Double?
        Public Property Default_Guid As Guid?

        Public Property DefaultOption As Integer = 0
        Public Property Selection As String = ""
        Public Property SelectionValues As String = ""
        Public Property RefType As Integer?
        Public Property SelectionOption_1 As Integer
        Public Property Label_NL As String

        Public Property Label_EN As String
    End Class

    ''' <summary>
    ''' Builds the ordered field list for the dossier request, grouped into sections that each start
    ''' with an ID 92 entry whose label begins with "&lt;br /&gt;". ID 92 therefore appears several
    ''' times, so these entries cannot be keyed by ID. Some fields (8, 10, 88) set no Visible_ flag
    ''' and stay hidden in every status. Field 5 carries a default but is likewise never visible.
    ''' </summary>
    Private Function GetFieldsForDossier() As List(Of RequestField)
        ' The attachment fields 72 to 76 share one Selection condition. It limits choices to
        ' attachments on the current discussion whose file extension is docx, doc, pdf or xlsx.
        ' Fields 67, 68 and 43 turn "Expires in" into a number from 1 to 9 plus a unit of days,
        ' weeks or months.
        Return New List(Of RequestField) From {
                New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Label_NL = "Dossier", .Label_EN = "Dossier"},
                New RequestField With {.ID = 1, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Mandatory_Realized = True, .Mandatory_Processed = True, .DefaultOption = 1, .Label_NL = "Verantwoordelijke", .Label_EN = "Responsible"},
                New RequestField With {.ID = 2, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Mandatory_Realized = True, .Mandatory_Processed = True, .Label_NL = "Titel", .Label_EN = "Title"},
                New RequestField With {.ID = 5, .Columns = 2, .InFront = True, .Edit_Open = True, .Default_Integer = 10, .Label_NL = "Security level", .Label_EN = "Security level"},
                New RequestField With {.ID = 6, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Rejected = True, .Edit_Open = True, .Edit_Rejected = True, .Mandatory_Open = True, .Mandatory_Approved = True, .DefaultOption = 1, .Label_NL = "Verzenden op", .Label_EN = "Send at"},
                New RequestField With {.ID = 7, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Visible_Rejected = True, .Edit_Open = True, .Edit_Rejected = True, .Mandatory_Open = True, .Mandatory_Approved = True, .DefaultOption = 1, .Label_NL = "om", .Label_EN = "on"},
                New RequestField With {.ID = 8, .Columns = 1, .InFront = True, .Label_NL = "End date", .Label_EN = "End date"},
                New RequestField With {.ID = 10, .Columns = 1, .InFront = False, .Label_NL = "Duration", .Label_EN = "Duration"},
                New RequestField With {.ID = 57, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Rejected = True, .Edit_Open = True, .Edit_Rejected = True, .Default_Integer = 0, .Label_NL = "Klaar om te verzenden", .Label_EN = "Ready to sent"},
                New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Label_NL = "<br />Documenten", .Label_EN = "<br />Documents"},
                New RequestField With {.ID = 33, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Mandatory_Realized = True, .Mandatory_Processed = True, .Mandatory_Rejected = True, .Label_NL = "Document", .Label_EN = "Document", .SelectionOption_1 = 8},
                New RequestField With {.ID = 72, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Selection = "exists(select * from Attachments a_sub where a_sub.Entity = BacoDiscussions.ID and a_sub.AttachmentFileExtension in ('docx', 'doc', 'pdf', 'xlsx'))", .RefType = 2, .Label_NL = "Bijlage algemene voorwaarde", .Label_EN = "Attachment terms and conditions"},
                New RequestField With {.ID = 73, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Selection = "exists(select * from Attachments a_sub where a_sub.Entity = BacoDiscussions.ID and a_sub.AttachmentFileExtension in ('docx', 'doc', 'pdf', 'xlsx'))", .RefType = 2, .Label_NL = "Bijlage 1", .Label_EN = "Attachment 1"},
                New RequestField With {.ID = 74, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Selection = "exists(select * from Attachments a_sub where a_sub.Entity = BacoDiscussions.ID and a_sub.AttachmentFileExtension in ('docx', 'doc', 'pdf', 'xlsx'))", .RefType = 2, .Label_NL = "Bijlage 2", .Label_EN = "Attachment 2"},
                New RequestField With {.ID = 75, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Selection = "exists(select * from Attachments a_sub where a_sub.Entity = BacoDiscussions.ID and a_sub.AttachmentFileExtension in ('docx', 'doc', 'pdf', 'xlsx'))", .RefType = 2, .Label_NL = "Bijlage 3", .Label_EN = "Attachment 3"},
                New RequestField With {.ID = 76, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Selection = "exists(select * from Attachments a_sub where a_sub.Entity = BacoDiscussions.ID and a_sub.AttachmentFileExtension in ('docx', 'doc', 'pdf', 'xlsx'))", .RefType = 2, .Label_NL = "Bijlage 4", .Label_EN = "Attachment 4"},
                New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Label_NL = "<br />E-Mail", .Label_EN = "<br />E-Mail"},
                New RequestField With {.ID = 42, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Label_NL = "Onderwerp", .Label_EN = "Subject"},
                New RequestField With {.ID = 82, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Label_NL = "Message", .Label_EN = "Message"},
                New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Label_NL = "<br />Ondertekenaars", .Label_EN = "<br />Signees"},
                New RequestField With {.ID = 67, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Mandatory_Open = True, .Default_Integer = 0, .SelectionValues = "0,Sequential;1,Parallel", .Label_NL = "Volgorde", .Label_EN = "Order"},
                New RequestField With {.ID = 68, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Default_Integer = 2, .SelectionValues = "1;2;3;4;5;6;7;8;9", .Label_NL = "Verloopt in", .Label_EN = "Expires in"},
                New RequestField With {.ID = 43, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Default_String = "1", .SelectionValues = "0,Days,1722;1,Weeks,7161;2,Months,1553", .Label_NL = "eenheid", .Label_EN = "unit"},
                New RequestField With {.ID = 44, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Label_NL = "Re-direct na ondertekenen", .Label_EN = "Re-direct after signing"},
                New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Label_NL = "<br />Logging", .Label_EN = "<br />Logging"},
                New RequestField With {.ID = 88, .Columns = 2, .InFront = True, .Label_NL = "Dossier ID", .Label_EN = "Dossier ID"},
                New RequestField With {.ID = 87, .Columns = 1, .InFront = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Laatste status", .Label_EN = "Last status"},
                New RequestField With {.ID = 86, .Columns = 1, .InFront = False, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Laatste status detail", .Label_EN = "Last status detail"},
                New RequestField With {.ID = 11, .Columns = 1, .InFront = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Laatste status datum", .Label_EN = "Last status date"},
                New RequestField With {.ID = 12, .Columns = 1, .InFront = False, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Laatste status tijd", .Label_EN = "Last status time"},
                New RequestField With {.ID = 13, .Columns = 1, .InFront = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Afgerond", .Label_EN = "Completed"},
                New RequestField With {.ID = 14, .Columns = 1, .InFront = False, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Afgerond om", .Label_EN = "Completed at"},
                New RequestField With {.ID = 93, .Columns = 2, .InFront = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "<br />Ondertekende documenten", .Label_EN = "<br />Signed attachments"}
        }
    End Function
    ''' <summary>
    ''' Builds the ordered field list for a signer request, with the same heading convention and
    ''' repeated ID 92. Field 90 ties the signer to its dossier and is mandatory in every status
    ''' except rejected. Most fields are visible in all statuses; the e-mail override and sign-field
    ''' sections show only for new and open requests.
    ''' </summary>
    Private Function GetFieldsForSigner() As List(Of RequestField)
        ' The sign-field options default to "1" for signature, initials and sign date, and "0" for
        ' signer name. Their choice lists start with an empty entry (";1,Yes,...") except for
        ' signature, which offers only Yes. The three upload slots pair a document field (48, 49,
        ' 50) with a mandatory flag (58, 59, 60), each flag defaulting to 0.
        Return New List(Of RequestField) From {
            New RequestField With {.ID = 90, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Mandatory_Realized = True, .Mandatory_Processed = True, .Label_NL = "Dossier", .Label_EN = "Dossier", .SelectionOption_1 = 1},
            New RequestField With {.ID = 2, .Columns = 2, .InFront = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Mandatory_Realized = True, .Mandatory_Processed = True, .Default_String = "Ondertekenaar", .Label_NL = "Description", .Label_EN = "Description"},
            New RequestField With {.ID = 5, .Columns = 2, .InFront = True, .Edit_Open = True, .Default_Integer = 10, .Label_NL = "Security level", .Label_EN = "Security level"},
            New RequestField With {.ID = 6, .Columns = 2, .InFront = True, .Edit_Open = True, .DefaultOption = 1, .Label_NL = "Start date", .Label_EN = "Start date"},
            New RequestField With {.ID = 8, .Columns = 2, .InFront = True, .Edit_Open = True, .Label_NL = "End date", .Label_EN = "End date"},
            New RequestField With {.ID = 10, .Columns = 2, .InFront = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Duration", .Label_EN = "Duration"},
            New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Label_NL = "<br />Ondertekenaar", .Label_EN = "<br />Signee"},
            New RequestField With {.ID = 71, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Default_Integer = 1, .SelectionValues = "1;2;3;4;5;6;7;8;9", .Label_NL = "Volgorde", .Label_EN = "Sign order"},
            New RequestField With {.ID = 30, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Account", .Label_EN = "Account", .SelectionOption_1 = 7},
            New RequestField With {.ID = 31, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Contact", .Label_EN = "Contact"},
            New RequestField With {.ID = 1, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Resource", .Label_EN = "Resource", .SelectionOption_1 = 1},
            New RequestField With {.ID = 61, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Default_Integer = -1, .Label_NL = "Gebruik zakelijk adres", .Label_EN = "Use business address"},
            New RequestField With {.ID = 43, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Naam", .Label_EN = "Name"},
            New RequestField With {.ID = 44, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "E-mail", .Label_EN = "E-mail"},
            New RequestField With {.ID = 45, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Mobiel nummer", .Label_EN = "Mobile phone"},
            New RequestField With {.ID = 67, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Mandatory_Realized = True, .Mandatory_Processed = True, .Default_Integer = 0, .SelectionValues = "0,Ondertekenaar;1,CC;2,DC", .Label_NL = "Rol", .Label_EN = "Role"},
            New RequestField With {.ID = 68, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Mandatory_Realized = True, .Mandatory_Processed = True, .Default_Integer = 0, .SelectionValues = "0,Link in e-mail;1,SMS One-Time Password", .Label_NL = "Authenticatie", .Label_EN = "Authentication"},
            New RequestField With {.ID = 69, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Mandatory_Realized = True, .Mandatory_Processed = True, .Default_Integer = 0, .SelectionValues = "0,Nederlands;1,Engels;2,Duits;3,Spaans;4,Frans", .Label_NL = "Taal", .Label_EN = "Language"},
            New RequestField With {.ID = 46, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Default_String = "https://esign.example/bedankt-voor-het-tekenen/", .Label_NL = "Re-direct na ondertekenen", .Label_EN = "Re-direct after signing"},
            New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Default_String = "Standaard wordt het onderwerp en het bericht vanaf het dossier gebruikt. Vul hier iets in om het specifiek voor deze ondertekenaar aan te passen.", .Label_NL = "<br />E-mail (overrule Dossier E-mail)", .Label_EN = "<br />E-mail (overrule Dossier E-mail)"},
            New RequestField With {.ID = 42, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Label_NL = "Onderwerp", .Label_EN = "Subject"},
            New RequestField With {.ID = 82, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Label_NL = "(Afwijkende) message", .Label_EN = "Message"},
            New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Default_String = "Onderteken-velden zijn hard-coded:<br />  {{signature1}}, {{initials1}}, {{signaturedate1}}, {{signaturename1}}<br />  Verhoog het getal 1 voor elke ondertekenaar.", .Label_NL = "<br />Ondertekenvelden", .Label_EN = "<br />Sign fields"},
            New RequestField With {.ID = 51, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Mandatory_Open = True, .Default_String = "1", .SelectionValues = "1,Yes,1014", .Label_NL = "Handtekening", .Label_EN = "Signature"},
            New RequestField With {.ID = 84, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Mandatory_Open = True, .Default_String = "1", .SelectionValues = ";1,Yes,1014;0,No,1015", .Label_NL = "Initialen", .Label_EN = "Initials"},
            New RequestField With {.ID = 85, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Mandatory_Open = True, .Default_String = "1", .SelectionValues = ";1,Yes,1014;0,No,1015", .Label_NL = "Datum van ondertekenen", .Label_EN = "Sign date"},
            New RequestField With {.ID = 86, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Edit_Open = True, .Mandatory_Open = True, .Mandatory_Approved = True, .Mandatory_Realized = True, .Mandatory_Processed = True, .Default_String = "0", .SelectionValues = ";1,Yes,1014;0,No,1015", .Label_NL = "Naam van ondertekenaar", .Label_EN = "Name of signer"},
            New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Label_NL = "<br />Te uploaden documenten", .Label_EN = "<br />Request documents to upload"},
            New RequestField With {.ID = 57, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Default_Integer = 0, .Label_NL = "Verzoek documenten te uploaden", .Label_EN = "Request documents to upload"},
            New RequestField With {.ID = 47, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Begeleidende tekst", .Label_EN = "Accompanying text"},
            New RequestField With {.ID = 48, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Upload document 1", .Label_EN = "Upload document 1"},
            New RequestField With {.ID = 58, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Default_Integer = 0, .Label_NL = "Upload document 1 verplicht?", .Label_EN = "Upload document 1 mandatory?"},
            New RequestField With {.ID = 49, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Upload document 2", .Label_EN = "Upload document 2"},
            New RequestField With {.ID = 59, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Default_Integer = 0, .Label_NL = "Upload document 2 verplicht?", .Label_EN = "Upload document 2 mandatory?"},
            New RequestField With {.ID = 50, .Columns = 1, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Label_NL = "Upload document 3", .Label_EN = "Upload document 3"},
            New RequestField With {.ID = 60, .Columns = 1, .InFront = False, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .Default_Integer = 0, .Label_NL = "Upload document 3 verplicht?", .Label_EN = "Upload document 3 mandatory?"},
            New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_New = True, .Visible_Open = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Default_String = "Vul als tag-naam enkel de naam in, in het document moet deze naam tussen {{ en }} komen te staan.", .Label_NL = "<br />Extra invoervelden", .Label_EN = "<br />Extra fields"},
            New RequestField With {.ID = 92, .Columns = 2, .InFront = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Edit_Open = True, .TextColour = 39168, .FontStyle = 1, .Label_NL = "<br />Logging", .Label_EN = "<br />Logging"},
            New RequestField With {.ID = 88, .Columns = 2, .InFront = True, .Edit_Open = True, .Label_NL = "Signee ID", .Label_EN = "Signee ID"},
            New RequestField With {.ID = 87, .Columns = 2, .InFront = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Laatste status", .Label_EN = "Last status"},
            New RequestField With {.ID = 11, .Columns = 1, .InFront = True, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Laatste status datum", .Label_EN = "Last status date"},
            New RequestField With {.ID = 12, .Columns = 1, .InFront = False, .Visible_Approved = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Laatste status tijd", .Label_EN = "Last status time"},
            New RequestField With {.ID = 13, .Columns = 1, .InFront = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Afgerond", .Label_EN = "Completed"},
            New RequestField With {.ID = 14, .Columns = 1, .InFront = False, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "Afgerond om", .Label_EN = "Completed at"},
            New RequestField With {.ID = 93, .Columns = 2, .InFront = True, .Visible_Realized = True, .Visible_Processed = True, .Visible_Rejected = True, .Label_NL = "<br />Attachments", .Label_EN = "<br />Attachments"}
        }
    End Function

#End Region

End Class
