Imports SelmeRo.Models
Imports SelmeRo.Synergy.General
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Page
Imports Exact.Web.Standard
Imports Exact.Web.UI.Controls
Public Class SelmeRoDossierError
    Inherits Base

    ''' <summary>
    ''' Filled by the query in Page_Load and read when the list view asks for its rows.
    ''' </summary>
    Private ErrorData = Nothing

    '-------------------------------------------------------------------
    ' Page_Init sets up the page
    '-------------------------------------------------------------------
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init

        '-------------------------------------------------------------------
        ' Multi Browser support
        '  This must be set to enable the MultiBrowser Support
        '
        Me.MultiBrowserSupport = True
        '
        ' Security Level for this page
        ' 10 for all users
        ' 20 only for power users and admins
        '
        Me.AppSecurityLevel = 10
        '
        '  User License check is based on a User defined Enum/ListOfValues
        '  Specify Less or Equal to the EnumValue or TermCode.
        '
        '  Attention: The Lowest value is 10!
        '
        '  Enumvalue          TermCode   Description
        '  UserLicenseType_0  7153       No software product committed
        '  UserLicenseType_10 7154       Payroll Specialist
        '  UserLicenseType_20 7155       HR Professional
        '  UserLicenseType_30 7156       Time Specialist
        '  UserLicenseType_40 7157       Workflow Designer
        '
        Me.AppUserLicenseType = Me.UserLicenseType_10
        '
        '-------------------------------------------------------------------

    End Sub
    '-------------------------------------------------------------------
    ' Page_Load the page is showned
    ' Implement your databinds and databases calls here
    ' You may use also Page_LoadComplete or OnPreRender
    '----------------------------------------------------------------------

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'do page level security checks
        If Not (env.IsUserInRole(LicensedRole.w121_Action_to_sign_integration__AD_2_4, "", "", AccessLevels.ActionAllowed.priv_create) _
            AndAlso env.IsAdmin) Then AccessDenied()
        ' Missing settings do not deny access; the page shows an error and becomes read-only.
        If Not SettingsOK(env) Then
            ErrorMsg.Errors.Add(term.ConstructTerm(TermCodes.TC_ACTION_NOT_ALLOWED, TermCodes.TC_MISSING, TermCodes.TC_Setting))
            [ReadOnly] = True
        Else
            lvRequestDossiers.Visible = True
        End If
        'Check if add-on is licensed
        If Not SelmeRoIsLicensed(env, ErrorMsg) Then [ReadOnly] = True

        ' This runs after both the settings check and the license check, so either failure hides
        ' the list and the refresh button.
        If [ReadOnly] Then
            btnRefresh.Visible = False
            lvRequestDossiers.Visible = False
        End If
        ' Falls back to -1 when the module setting is absent.
        Dim Req = env.Setting(SettingType.R_Module, "AlreTorSelmeRoReqTypeError", -1)
        Dim QB As New QueryBuilder(conn)
        QB.Select = "a.ID, a.HID, a.Description, a.RequestComments, h.fullname"
        QB.From = "Absences a"
        ' The left join keeps absences without a matching employee, which leaves fullname empty.
        QB.AppendFrom(JoinType.LeftJoin, "humres h", "h.res_id = a.EmpID")
        QB.AppendWhereParameter("a.Type", 1)
        QB.AppendWhere("a.Status", 1) 'need read
        QB.OrderBy = "a.HID"
        ErrorData = conn.Query(QB, Req)
        'All done
    End Sub

    Public Sub RequestDossiers_OnGetData()
        ' lvRequestDossiers is made visible only when the settings are present, and Page_Load
        ' hides it again when the page is read-only.
        If Not [ReadOnly] AndAlso lvRequestDossiers.Visible Then
            ' With no result, a single message row spans every column.
            If ErrorData Is Nothing Then
                lvRequestDossiers.RowStart(0)
                lvRequestDossiers.RowCell(env.term.String(6450, "No data found."), "colspan=""" & lvRequestDossiers.ColSpan & """", True)
                lvRequestDossiers.RowEnd()
            Else
                ' ErrorData is indexed (row, column) in the order of QB.Select: 0 ID, 1 HID, 2
                ' Description, 3 RequestComments, 4 fullname. UBound gives the last row index.
                For i As Integer = 0 To UBound(ErrorData)
                    With lvRequestDossiers
                        .RowStart(i)
                        ' Shows the formatted HID but links to the absence by its ID.
                        .RowCellStandardRef(Tools.FormatHumanID(ErrorData(i, 1)), StandardRef.ActAbsence, ErrorData(i, 0))
                        .RowCell(ErrorData(i, 2), "", True)
                        .RowCell(ErrorData(i, 3), "", True)
                        .RowCell(ErrorData(i, 4), "", True)
                        .RowEnd()
                    End With
                Next
            End If
        End If
    End Sub

End Class
