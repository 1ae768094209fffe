' Maintains the plug-in's company settings and its table of named connections, each with a client
' ID and a secret. Page_Load drives a round trip through the hidden Action field: it rebuilds the
' connection list from the database and posted form, then loads, validates or saves depending on
' the mode, and finally records the mode in LastAction and resets Action to PostBack.
' ShowConnections renders the list, either as read-only text or as inputs whose names carry the
' connection ID. ReadConnections reads those names back on the next post. Unlicensed or non-admin
' users are held in View mode, and SaveSettings runs only for admins.
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls

Imports General = SelmeRo.Synergy.General

Partial Public Class SelmeRoSettings
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Page modes are stored as their numeric values in the hidden Action and LastAction fields and
    ''' compared against this enum on every request.
    ''' </summary>
    Private Enum PageModes
        View
        Edit
        Save
        PostBack
    End Enum

    ''' <summary>
    ''' Column positions of the query in PopulateRequestTypeComboBox, in select order: 0 and 1 come
    ''' from the main type, and 3 to 5 from the absence type.
    ''' </summary>
    Private Enum FieldsRequestAndDocumentTypes
        GroupID
        GroupDescription
        GroupDescriptionTermID
        Type
        Description
        TermId
    End Enum

    ''' <summary>
    ''' In-memory row of the connections table; an ID of 0 marks the blank, not yet stored row that
    ''' edit screens offer for adding a connection.
    ''' </summary>
    Private Class Connection
        Public Property ID As Integer
        Public Property Name As String
        Public Property ClientId As Integer
        Public Property Secret As String
        Public Property InUse As Boolean
        ''' <summary>
        ''' Set only by ReadConnections from the posted delete checkbox, and only for rows that are
        ''' not in use; SaveSettings deletes rows where it is True.
        ''' </summary>
        Public Property [Delete] As Boolean
    End Class

    ''' <summary>
    ''' Rebuilt on every request by LoadConnections and read by validation, saving and rendering, so
    ''' it must be loaded before any of them run.
    ''' </summary>
    Private Connections As New List(Of Connection)
    ''' <summary>
    ''' Set from env.IsAdmin in Page_Load; it gates saving, validation, edit/save button visibility
    ''' and SetReadOnly.
    ''' </summary>
    Private AllowEditSettings As Boolean = False

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = UserLicenseType.Administrator
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The header shows the plug-in version next to a translated "Version" caption.
        hdrProps.InnerHTML = String.Format("<b>{0}</b>: {1}", term.String(3823, "Version"), General.Settings.GetVersion())

        ' Access denied for security role independent users.
        If Not env.IsUserInRole(licRole_Synera, "", "", 3) Then
            AccessDenied()
        End If

        ' Because of plug-in settings.
        If Not General.Validators.SelmeRoIsLicensed(env, ErrorMsg) Then
            ' When licensing fails, the page is frozen in View mode with both buttons disabled,
            ' whatever mode was posted.
            [ReadOnly] = True
            btnEdit.Enabled = False
            btnSave.Enabled = False
            Action.Value = PageModes.View
        End If

        ' Allow for Admin users only.
        AllowEditSettings = env.IsAdmin()
        ' Non-admins are forced to View mode here, so the Select below can never reach Edit or
        ' Save for them.
        If Not AllowEditSettings Then
            Action.Value = PageModes.View
            ' Set page ReadOnly, so if btnEDIT is clicked, while not having EDIT
            ' rights, all static fields will be populated with data.
            [ReadOnly] = True
        End If

        ' The three request-type dropdowns are refilled from the database on every request, before
        ' any mode-specific loading sets their values.
        PopulateRequestTypeComboBox()

        ' Gather data from saved connections
        LoadConnections()

        ' Determine Action
        Select Case Action.Value
            ' View and Edit both reload stored settings; only Edit makes the form writable, and
            ' LoadSettings uses the mode to decide whether to decrypt the proxy password.
            Case PageModes.View
                LoadSettings()
                SetReadOnly(True)
            Case PageModes.Edit
                LoadSettings()
                SetReadOnly(False)
            ' LoadConnections has already run above, so in Save mode Connections holds the posted
            ' values when ValidateSettings and SaveSettings use them.
            Case PageModes.Save
                ' Settings are validated to keep the page in edit mode with the current data when an
                ' error occurs. Otherwise SQL insert errors will re-populate the form that is presented
                ' to the user.
                If ValidateSettings() Then
                    ' After a successful save, the stored values are reloaded and the page returns
                    ' to read-only View mode.
                    SaveSettings()
                    Action.Value = PageModes.View
                    LoadSettings()
                    [ReadOnly] = True
                    SetReadOnly(True)
                Else
                    ' On failure nothing is reloaded, so the controls keep the user's posted
                    ' entries and the validation messages.
                    Action.Value = PageModes.Edit
                    SetReadOnly(False)
                End If
            ' In PostBack mode the controls keep their posted values and nothing is reloaded from
            ' settings.
            Case PageModes.PostBack
                SetReadOnly(False)
        End Select

        ' Init UI visuals.
        InitUI()

        ' Keep track
        LastAction.Value = Action.Value

        ' Update Action after processing
        Action.Value = PageModes.PostBack
    End Sub

    ''' <summary>
    ''' Sets button visibility from the mode as it stands after Page_Load's processing; Save never
    ''' remains at this point, because it has already become View or Edit.
    ''' </summary>
    Private Sub InitUI()
        PopulateRequestTypeComboBox()

        If Action.Value = PageModes.View Then
            ' In View mode only the Edit button can appear, and only for admins; Save is shown for
            ' admins in Edit and PostBack.
            btnEdit.Visible = AllowEditSettings
            btnSave.Visible = False
        ElseIf Action.Value = PageModes.Edit _
            OrElse Action.Value = PageModes.PostBack Then
            btnEdit.Visible = False
            btnSave.Visible = AllowEditSettings
        End If

        InitUI_ProxyFields()
    End Sub

    ''' <summary>
    ''' Shows the proxy address and current-user toggle only when a proxy is used, and shows the
    ''' user name and password fields only when the current user is not used.
    ''' </summary>
    Private Sub InitUI_ProxyFields()
        If Not ifUseProxy.Value Then
            cfProxyAddress.Visible = False
            cfProxyCurrentUser.Visible = False
            cfProxyUserName.Visible = False
            cfProxyUserPassword.Visible = False
        Else
            cfProxyAddress.Visible = True
            cfProxyCurrentUser.Visible = True

            If CType(ifProxyCurrentUser.Value, Boolean) Then
                cfProxyUserName.Visible = False
                cfProxyUserPassword.Visible = False
            Else
                cfProxyUserName.Visible = True
                cfProxyUserPassword.Visible = True
            End If
        End If
    End Sub

#Region " -= Load / Save / Read =- "

    ''' <summary>
    ''' Reads every stored connection sorted by name, then optionally appends a blank row and
    ''' overlays posted form values. AddNewLine is False only after a save, when a clean reload from
    ''' the database is wanted.
    ''' </summary>
    Private Sub LoadConnections(Optional ByVal AddNewLine As Boolean = True)
        Connections = New List(Of Connection)

        ' A connection counts as in use when an absence exists whose type is the configured
        ' dossier request type, whose status is 0, 1 or 4, and whose FreeIntField_05 holds the
        ' connection ID.
        Dim objRecords As Object = conn.QueryUnsecure _
        ("select c.[ID], c.[Name], c.[ClientId], c.[Secret], " & _
        "case when exists(select * from Absences a where a.Type = @P1 " & _
        "and a.Status in (0, 1, 4) and a.FreeIntField_05 = c.ID) then 1 else 0 end " & _
        "as InUse from [dbo].[SelmeRoConnections] c order by c.[Name]", _
        env.Setting(SettingType.Company, "AlreTorSelmeRoReqTypeDossier"))
        If Not objRecords Is Nothing Then
            For iNo As Integer = 0 To UBound(objRecords)
                ' Columns are read by position in select order; InUse becomes True when the
                ' computed flag column is 1.
                Dim oConnection As New Connection With {
                    .ID = CType(objRecords(iNo, 0), Integer),
                    .Name = CType(objRecords(iNo, 1), String),
                    .ClientId = CType(objRecords(iNo, 2), Integer),
                    .Secret = CType(objRecords(iNo, 3), String),
                    .InUse = objRecords(iNo, 4) > 0,
                    .Delete = False
                }

                Connections.Add(oConnection)
            Next
        End If

        ' Only show the default connection when there is one 
        ' alphabetically for proper sorting. When no connections
        ' is loaded yet, there is no guarantee the default
        ' connection lays first (maybe even not present).
        If Connections.Count = 1 Then
            ' Only show there IS a default connection.

            Connections.Item(0).InUse = True
        End If

        ' The blank row with ID 0 is added only in Edit, Save and PostBack modes, so View mode
        ' renders stored connections only.
        If AddNewLine Then
            If Action.Value = PageModes.Edit _
            OrElse Action.Value = PageModes.Save _
            OrElse Action.Value = PageModes.PostBack Then

                ' P2000755. Show new line in case page has been stored
                ' through postback. Don't save new instance when 
                ' record creation failed twice.
                Connections.Add(New Connection With {
                    .ID = 0,
                    .ClientId = 0,
                    .Name = "",
                    .Secret = "",
                    .InUse = False
                })
                ' In Save and PostBack modes the posted inputs overwrite the loaded values,
                ' including those of the blank row. In Edit mode they are skipped, so entering
                ' edit shows the stored data.
                If Action.Value = PageModes.Save _
                OrElse Action.Value = PageModes.PostBack Then
                    ReadConnections() ' reading is required for loosing pagestate for newline
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies company settings into the controls. A blank proxy address means no proxy, and a blank
    ''' proxy user means the current user is used.
    ''' </summary>
    Private Sub LoadSettings()
        With env
            RequestTypesDossier.Value = .Setting _
                (SettingType.Company, "AlreTorSelmeRoReqTypeDossier")
            RequestTypeSigner.Value = .Setting _
                (SettingType.Company, "AlreTorSelmeRoReqTypeSigner")
            RequestTypeError.Value = .Setting _
                (SettingType.Company, "AlreTorSelmeRoReqTypeError")
            ifProxyAddress.Value = .Setting _
                (SettingType.Company, "AlreTorSelmeRoProxyAddress", "")
            ' For example, an empty stored address turns the proxy toggle off and leaves the user
            ' and password fields untouched.
            If String.IsNullOrWhiteSpace(CType(ifProxyAddress.Value, String)) Then
                ifUseProxy.Value = False
            Else
                ifUseProxy.Value = True
                ifProxyUserName.Value = .Setting _
                    (SettingType.Company, "AlreTorSelmeRoProxyUser")
                If String.IsNullOrWhiteSpace(CType(ifProxyUserName.Value, String)) Then
                    ifProxyCurrentUser.Value = True
                Else
                    ifProxyCurrentUser.Value = False
                    ' The stored password is decrypted only in Edit mode, with the user name as an
                    ' input. In any other mode the field holds a fixed mask instead of the
                    ' password.
                    If Action.Value = PageModes.Edit Then
                        ifProxyUserPassword.Value _
                            = General.Settings.DecryptProxyPassword(env, CType(ifProxyUserName.Value, String), CType(.Setting(SettingType.Company, "AlreTorSelmeRoProxyPass"), String))
                    Else
                        ifProxyUserPassword.Value = "**************************************************"
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Writes the settings and applies each connection row as an update, delete or insert, then
    ''' clears the session, reloads the connections and refreshes each stored client. It runs only
    ''' for admins.
    ''' </summary>
    Private Sub SaveSettings()
        Dim sInsert As String
        Dim sUpdate As String
        Dim sUpdate2 As String
        Dim sDelete As String
        Dim lstData As List(Of Object)

        If AllowEditSettings Then

            With env
                .Setting(SettingType.Company, "AlreTorSelmeRoReqTypeDossier") = RequestTypesDossier.Value
                .Setting(SettingType.Company, "AlreTorSelmeRoReqTypeSigner") = RequestTypeSigner.Value
                .Setting(SettingType.Company, "AlreTorSelmeRoReqTypeError") = RequestTypeError.Value

                ' With the proxy off, the address, user and password are all blanked. With the
                ' current user selected, only the user and password are blanked.
                If CType(ifUseProxy.Value, Boolean) Then
                    .Setting(SettingType.Company, "AlreTorSelmeRoProxyAddress") = ifProxyAddress.Value
                    If CType(ifProxyCurrentUser.Value, Boolean) Then
                        .Setting(SettingType.Company, "AlreTorSelmeRoProxyUser") = ""
                        .Setting(SettingType.Company, "AlreTorSelmeRoProxyPass") = ""
                    Else
                        .Setting(SettingType.Company, "AlreTorSelmeRoProxyUser") = ifProxyUserName.Value
                        ' The password is encrypted together with the user name it belongs to, the
                        ' same pair LoadSettings passes to the decrypt call.
                        .Setting(SettingType.Company, "AlreTorSelmeRoProxyPass") = General.Settings.EncryptProxyPassword(env, CType(ifProxyUserName.Value, String), CType(ifProxyUserPassword.Value, String))
                    End If
                Else
                    .Setting(SettingType.Company, "AlreTorSelmeRoProxyAddress") = ""
                    .Setting(SettingType.Company, "AlreTorSelmeRoProxyUser") = ""
                    .Setting(SettingType.Company, "AlreTorSelmeRoProxyPass") = ""
                End If
            End With

            ' Parameters bind by position from lstData: @P1 is the first item added, @P2 the
            ' second, and so on. The insert reuses @P4 for both creator and modifier, so it needs
            ' four values.
            sInsert = "insert into [dbo].[SelmeRoConnections]([Name], [ClientId], [Secret], [OAuth], SysCreated, SysCreator, SysModified, SysModifier) values(@P1, @P2, @P3, NULL, getdate(), @P4, getdate(), @P4)"
            sUpdate = "update [dbo].[SelmeRoConnections] set [Name] = @P1, SysModified = getdate(), SysModifier = @P2 where ID = @P3"
            sUpdate2 = "update [dbo].[SelmeRoConnections] set [Name] = @P1, [ClientId] = @P2, [Secret] = @P3, [OAuth] = NULL, SysModified = getdate(), SysModifier = @P4 where ID = @P5"
            sDelete = "delete from [dbo].[SelmeRoConnections] where ID = @P1"
            lstData = New List(Of Object)

            For Each oConnection As Connection In Connections
                lstData.Clear()
                ' Stored rows that are in use only have their name updated; their client ID and
                ' secret stay untouched. Deletion is checked only for rows not in use. Every other
                ' stored row is fully rewritten with OAuth reset to NULL.
                If oConnection.ID > 0 Then
                    If oConnection.InUse Then
                        lstData.Add(oConnection.Name)
                        lstData.Add(env.ResourceID)
                        lstData.Add(oConnection.ID)
                        conn.ExecUnsecure(sUpdate, lstData.ToArray)
                    ElseIf oConnection.Delete Then
                        lstData.Add(oConnection.ID)
                        conn.ExecUnsecure(sDelete, lstData.ToArray)
                    Else
                        lstData.Add(oConnection.Name)
                        lstData.Add(oConnection.ClientId)
                        lstData.Add(oConnection.Secret)
                        lstData.Add(env.ResourceID)
                        lstData.Add(oConnection.ID)
                        conn.ExecUnsecure(sUpdate2, lstData.ToArray)
                    End If
                Else
                    ' The blank row is inserted only when a name was typed, so leaving it empty
                    ' adds nothing.
                    If Not String.IsNullOrWhiteSpace(oConnection.Name) Then
                        lstData.Add(oConnection.Name)
                        lstData.Add(oConnection.ClientId)
                        lstData.Add(oConnection.Secret)
                        lstData.Add(env.ResourceID)
                        conn.ExecUnsecure(sInsert, lstData.ToArray)
                    End If
                End If
            Next

            ' Session.Clear removes all of this user's session items, not only those of this page.
            Try
                Session.Clear()
            Catch ex As Exception
                ' .Net 4.x currently has a bug / unwanted behavior when removing
                ' objects from the session object within a user control. In the 
                ' Session control all items are removed correctly, but in the
                ' parent Page object they are not. When enumerating the Page
                ' Session object, it turns out to be empty. When iterating over
                ' the Page Session object by index, it hangs on an old item found
                ' at index 0.
                '
                ' For now, let the user manually clear its session after saving.
                ErrorMsg.Errors.Add("Session could not be cleared. " _
                                    & "You need to manually clear your session.")
            End Try

            ' Reloaded without the blank row and without reading the form, so Connections now
            ' reflects the database after the writes above.
            LoadConnections(False)

            'Clear cached Stiply clients
            Try
                ' Each stored connection ID is passed to GetClient with True, and the client is
                ' disposed at once. Any failure is swallowed, so it cannot undo or fail the save
                ' that already happened.
                Dim objRecords As Object = conn.QueryUnsecure("select [ID] from [dbo].[SelmeRoConnections]", Nothing, EDLQueryOptions.DisableStaticFields)
                If Not objRecords Is Nothing Then
                    Using oClient = General.StiplyClientHelper.Instance(env)
                        For iNo As Integer = 0 To UBound(objRecords)
                            Using client = oClient.GetClient(CType(objRecords(iNo), Integer), True)
                            End Using
                        Next
                    End Using
                End If
            Catch ex As Exception
                'Do nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Overlays posted values onto Connections, matching inputs by the ID embedded in their names.
    ''' For example, row 7 reads txtName7, txtClientId7, txtSecret7 and chkDel7, and the blank row
    ''' reads the same names with 0.
    ''' </summary>
    Private Sub ReadConnections()
        Dim sName As String
        Dim sClientId As String
        Dim sDelete As String
        Dim sSecret As String
        Dim iClientId As Integer

        For Each oConnection As Connection In Connections
            sName = Request.Form($"txtName{oConnection.ID}")
            sClientId = Request.Form($"txtClientId{oConnection.ID}")
            sSecret = Request.Form($"txtSecret{oConnection.ID}")
            sDelete = Request.Form($"chkDel{oConnection.ID}")
            ' A client ID that is missing or not numeric, such as "abc", leaves iClientId at 0,
            ' which validation then reports as incomplete.
            iClientId = 0 : Integer.TryParse(sClientId, iClientId)

            ' The blank row takes the posted values only when a name was entered. Otherwise it
            ' keeps its empty defaults.
            If oConnection.ID = 0 Then
                If Not String.IsNullOrWhiteSpace(sName) Then
                    oConnection.Name = sName
                    oConnection.ClientId = iClientId
                    oConnection.Secret = sSecret
                End If
            Else
                ' Rows in use get only their name from the form, because ShowConnections renders
                ' their client ID and secret as plain text with no inputs to post.
                oConnection.Name = sName
                If Not oConnection.InUse Then
                    oConnection.ClientId = iClientId
                    oConnection.Secret = sSecret
                    ' A checked box posts "on", and an unchecked one posts nothing, so Delete is
                    ' True only for a non-blank value other than "0".
                    oConnection.Delete = (Not String.IsNullOrWhiteSpace(sDelete) AndAlso sDelete <> "0")
                End If
            End If
        Next
    End Sub

#End Region

#Region " -= Validation =- "

    ''' <summary>
    ''' Returns True only when ErrorMsg holds no errors at the end, so any message added earlier in
    ''' the same request also makes validation fail. Returns False at once for non-admins.
    ''' </summary>
    Private Function ValidateSettings() As Boolean
        Dim nErrors As Integer
        Dim arr As List(Of String)

        If Not AllowEditSettings Then
            Return False
        End If

        ' The dossier and signer request types are mandatory, and the error request type is
        ' optional.
        ValidateSetting(cfRequestTypesDossier, RequestTypesDossier)
        ValidateSetting(cfRequestTypeSigner, RequestTypeSigner)

        ' Must be different.
        If RequestTypesDossier.Valid AndAlso RequestTypeSigner.Valid AndAlso RequestTypesDossier.Value = RequestTypeSigner.Value Then
            RequestTypeSigner.Valid = False
            RequestTypeSigner.ValidationError = term.ConstructTerm(20006, "Invalid", 0, "Must different from: " & term.String(cfRequestTypesDossier.CaptionID, cfRequestTypesDossier.Caption))
            ErrorMsg.Errors.Add(RequestTypeSigner.ValidationError)
        End If

        ' RequestTypeError not mandatory but must be different from RequestTypeDossier AND RequestTypeSigner
        If Not RequestTypeError.Value Is Nothing Then
            If RequestTypesDossier.Value = RequestTypeError.Value Then
                RequestTypeError.Valid = False
                RequestTypeError.ValidationError = term.ConstructTerm(20006, "Invalid", 0, "Must different from: " & term.String(cfRequestTypesDossier.CaptionID, cfRequestTypesDossier.Caption))
                ErrorMsg.Errors.Add(RequestTypeError.ValidationError)
            ElseIf RequestTypeSigner.Value = RequestTypeError.Value Then
                RequestTypeError.Valid = False
                RequestTypeError.ValidationError = term.ConstructTerm(20006, "Invalid", 0, "Must different from: " & term.String(cfRequestTypeSigner.CaptionID, cfRequestTypeSigner.Caption))
                ErrorMsg.Errors.Add(RequestTypeError.ValidationError)
            End If
        End If

        nErrors = ErrorMsg.Errors.Count

        ' Check names for existence
        arr = New List(Of String)
        ' Names are compared case-insensitively against the rows before them. For example, "Main"
        ' followed by "main" flags the second row. Blank names are never reported as duplicates.
        For Each oConnection As Connection In Connections
            If Not String.IsNullOrWhiteSpace(oConnection.Name) AndAlso arr.Contains(oConnection.Name.ToLower()) Then
                ErrorMsg.Errors.Add(term.ConstructTerm(19011, "Already exists", 4243, ":Description", 0, $"-{oConnection.Name}"))
            End If

            ' The blank row is checked only when a name was typed; it then needs a secret and a
            ' client ID above 0.
            If oConnection.ID = 0 Then
                If Not String.IsNullOrWhiteSpace(oConnection.Name) _
                AndAlso (String.IsNullOrWhiteSpace(oConnection.Secret) OrElse oConnection.ClientId <= 0) Then
                    ' key/secret nieuwe connectie gevuld
                    ErrorMsg.Errors.Add($"De nieuwe connectie {oConnection.Name} is niet volledig gevuld.")
                End If
            Else
                ' Stored rows need a name, a secret and a client ID above 0, and this holds even
                ' for rows marked for deletion.
                If String.IsNullOrWhiteSpace(oConnection.Name) Then
                    ErrorMsg.Errors.Add($"Bij connectie met clientId {oConnection.ClientId} ontbreekt de naam.")
                End If

                If String.IsNullOrWhiteSpace(oConnection.Secret) OrElse oConnection.ClientId <= 0 Then
                    ' key/secret bestaande connectie gevuld
                    If String.IsNullOrWhiteSpace(oConnection.Name) Then
                        ErrorMsg.Errors.Add($"De connectie met clientId {oConnection.ClientId} is niet volledig gevuld.")
                    Else
                        ErrorMsg.Errors.Add($"De connectie {oConnection.Name} is niet volledig gevuld.")
                    End If
                End If
            End If

            arr.Add(oConnection.Name.ToLower())
        Next

        ' Proxy fields are mandatory only when the proxy is used; the user name and password are
        ' required only when the current user is not used.
        If CType(ifUseProxy.Value, Boolean) Then
            ValidateSetting(cfProxyAddress, ifProxyAddress)
            If Not ifProxyCurrentUser.Value Then
                ValidateSetting(cfProxyUserName, ifProxyUserName)
                ValidateSetting(cfProxyUserPassword, ifProxyUserPassword)
            End If
        End If

        Return (ErrorMsg.Errors.Count = 0)
    End Function

    Private Function ValidateClient(ByVal key As String, ByVal secret As String) As Boolean
        Try
            Return True
        Catch ex As Exception
            ErrorMsg.Errors.Add("Invalid key and/or secret. A connection could not be established: " & ex.Message)
            If Not ex.InnerException Is Nothing Then
                ErrorMsg.Errors.Add(ex.InnerException.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the control invalid with a translated "Mandatory" message naming the card field's
    ''' caption when the value is Nothing or only trailing whitespace. The message is also added to
    ''' ErrorMsg.
    ''' </summary>
    Private Function ValidateSetting(ByRef cf As CardField, ByRef inp As BaseValidatedControl) As Boolean
        With inp
            If .Value Is Nothing OrElse Len(.Value.ToString.TrimEnd) = 0 Then
                .Valid = False
                .ValidationError = term.ConstructTerm(1795, "Mandatory", cf.CaptionID, ":" + cf.Caption)
                ErrorMsg.Errors.Add(.ValidationError)
                Return False
            End If
        End With

        Return True
    End Function

#End Region

    ''' <summary>
    ''' Non-admins always get read-only, whatever argument is passed.
    ''' </summary>
    Private Sub SetReadOnly(Optional ByVal bReadOnly As Boolean = True)
        If Not AllowEditSettings Then bReadOnly = True
        [ReadOnly] = bReadOnly
    End Sub

    Private Sub PopulateRequestTypeComboBox()
        PopulateRequestTypeComboBox(New ComboBox() {RequestTypesDossier, RequestTypeSigner, RequestTypeError})
    End Sub

    ''' <summary>
    ''' Query rows arrive ordered by main type, so consecutive rows with the same GroupID form one
    ''' group. For rows (group 1, type 10), (1, 11), (2, 20), each dropdown gets header 1 with 10
    ''' and 11, then header 2 with 20.
    ''' </summary>
    Private Sub PopulateRequestTypeComboBox(ByRef dropdowns() As ComboBox)
        Dim qs As New QueryBuilder(conn)
        Dim objRecords As Object
        Dim headers As Dictionary(Of Integer, String)
        Dim nHeaderId As Integer
        Dim sHeader As String

        qs.Select = "mt.ID, " _
                & " mt.Description," _
                & " mt.DescriptionTermID," _
                & " a.ID," _
                & " a.Description," _
                & " a.DescriptionTermID"

        qs.From = "AbsenceMainTypes mt"
        qs.AppendFrom(JoinType.InnerJoin, "AbsenceTypes a", "a.MainType = mt.ID")
        qs.AppendWhere("a.Active", 1)
        qs.OrderBy = "mt.Description, mt.ID, a.Description"

        ' All dropdowns are emptied first, so repeated calls in one request do not duplicate
        ' items.
        For Each dropdown As ComboBox In dropdowns
            dropdown.ListItems.Clear()
        Next

        objRecords = conn.Query(qs)
        If Not objRecords Is Nothing Then
            headers = Nothing
            nHeaderId = -1
            sHeader = ""
            For nIndex As Integer = 0 To UBound(objRecords)
                ' A change of GroupID flushes the collected group into every dropdown before a new
                ' group starts.
                If objRecords(nIndex, FieldsRequestAndDocumentTypes.GroupID) <> nHeaderId Then
                    If headers IsNot Nothing Then
                        ' Last group recs
                        For Each dropdown In dropdowns
                            PopulateComboBox(dropdown, headers, sHeader, 0)
                        Next
                        headers = Nothing
                    End If

                    nHeaderId = objRecords(nIndex, FieldsRequestAndDocumentTypes.GroupID)
                    sHeader = term.String(objRecords(nIndex, FieldsRequestAndDocumentTypes.GroupDescriptionTermID), objRecords(nIndex, FieldsRequestAndDocumentTypes.GroupDescription))
                    headers = New Dictionary(Of Integer, String)
                End If

                headers.Add(objRecords(nIndex, FieldsRequestAndDocumentTypes.Type),
                     term.String(objRecords(nIndex, FieldsRequestAndDocumentTypes.TermId), objRecords(nIndex, FieldsRequestAndDocumentTypes.Description)))
            Next nIndex

            ' Last group recs
            If headers IsNot Nothing Then
                For Each dropdown In dropdowns
                    PopulateComboBox(dropdown, headers, sHeader, 0)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a group header item with value -1, then one normal item per type. An empty or missing
    ''' dictionary adds nothing, not even the header.
    ''' </summary>
    Private Sub PopulateComboBox(ByRef cmb As ComboBox, ByRef data As Dictionary(Of Integer, String), Header As String, HeaderID As Integer)
        If data IsNot Nothing AndAlso data.Count <> 0 Then
            cmb.ListItems.Add(AddListItem(-1, HeaderID, Header, ListItemStyles.Group))
            For Each row In data
                cmb.ListItems.Add(AddListItem(row.Key, 0, row.Value, ListItemStyles.Normal))
            Next
        End If
    End Sub

    Private Function AddListItem(ByVal val As Integer, ByVal termID As Integer, ByVal termText As String, ByVal listItemStyle As ListItemStyles) As ListItem
        ' A missing caption becomes an empty string, so the list item never holds Nothing.
        If termText Is Nothing Then termText = ""
        Return New ListItem With {.Value = val, .Caption = termText, .CaptionID = termID, .ListItemStyle = listItemStyle}
    End Function

    ''' <summary>
    ''' Renders one row per connection based on LastAction, the mode after Page_Load's processing.
    ''' View shows plain text with a masked secret. Other modes show inputs whose names
    ''' ReadConnections reads back.
    ''' </summary>
    Public Sub ShowConnections() Handles lvConnections.GetData
        ' With no connections, a single "No data found." cell spans all columns.
        If Connections Is Nothing OrElse Connections.Count() = 0 Then
            lvConnections.RowStart(0)
            lvConnections.RowCell(env.Term.String(6450, "No data found."), "colspan=""" & lvConnections.ColSpan & """", True)
            lvConnections.RowEnd()
        Else
            Dim lvConnection As ListView
            Dim iRow As Integer = 0

            For Each oConnection As Connection In Connections
                lvConnection = lvConnections
                lvConnection.RowStart(iRow)

                If LastAction.Value = PageModes.View Then
                    lvConnection.RowCell(oConnection.Name, "", True)
                    lvConnection.RowCell(oConnection.ClientId, "", True)
                    ' KeyVault fix. Not showing the current value, nor asked for any feedback. 
                    lvConnection.RowCell("************************************************", "", True)
                    lvConnection.RowCell("", "", True)
                Else
                    lvConnection.RowCell(GetInputName(oConnection.ID, oConnection.Name), "", False)
                    ' Rows in use show their client ID and secret as text, so neither can be
                    ' changed or posted.
                    If oConnection.InUse Then
                        lvConnection.RowCell(oConnection.ClientId, "", True)
                        lvConnection.RowCell(oConnection.Secret, "", True)
                    Else
                        lvConnection.RowCell(GetInputClientId(oConnection.ID, oConnection.ClientId), "", False)
                        lvConnection.RowCell(GetInputClientSecret(oConnection.ID, oConnection.Secret), "", False)
                    End If
                    ' The delete checkbox is omitted for rows in use and for the blank new row, so
                    ' neither can be marked for deletion.
                    If oConnection.InUse OrElse oConnection.ID = 0 Then
                        ' Default connection can't be deleted. Connections in use can't be deleted.
                        lvConnection.RowCell("", "", True)
                    Else
                        lvConnection.RowCell(GetCheckBoxDelete(oConnection.ID, oConnection.Delete), "", False)
                    End If
                End If

                lvConnection.RowEnd()
                lvConnection = Nothing

                iRow += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' The box posts "on" only when checked; ReadConnections relies on that to set Delete.
    ''' </summary>
    Private Function GetCheckBoxDelete(ByVal connectionId As Integer, ByVal currentValue As Boolean) As String
        Dim sId As String = $"chkDel{connectionId}"
        Dim sChecked As String = If(currentValue, " checked=""checked""", "")
        Return $"<input type=""checkbox"" name=""{sId}"" id=""{sId}"" style=""vertical-align:middle;"" class=""saveHistory"" value=""on""{sChecked}>"
    End Function

    ''' <summary>
    ''' Renders a six-character numeric input named after the connection ID. Key presses are
    ''' filtered in the browser, and the integer value is written directly into the markup.
    ''' </summary>
    Private Function GetInputClientId(ByVal connectionId As Integer, ByVal currentValue As Integer) As String
        Dim inp As New Global.Exact.Web.UI.Controls.InputField With {
            .ID = $"txtClientId{connectionId}"
        }
        With inp
            .ValidationAs = ValidationAs.Numeric
            .ValidationLowerRange = 1
            .ValidationUpperRange = 999999
            .InputSize = 6
            .MaxLength = 6
            .Value = currentValue
            .AllowEmpty = False

            Dim sId As String = $"txtClientId{connectionId}"
            Return $"<input type=""text"" class=""saveHistory Text"" name=""{sId}"" id=""{sId}"" size=""6"" " +
                $"maxlength=""6"" onchange=""SysResetInvalidFlag('{sId}');"" onblur=""SysInputOnBlur(this)"" " +
                $"onfocus=""SysInputOnFocus(this);"" value=""{currentValue}"" style=""text-align:right;"" " +
                $"onkeypress=""return SysValidateNumber(event, true, false, false)"" > "
        End With
    End Function

    Private Function GetInputClientSecret(ByVal connectionId As Integer, ByVal currentValue As String) As String
        Return GetInputText($"txtSecret{connectionId}", 50, 100, currentValue)
    End Function

    Private Function GetInputName(ByVal connectionId As Integer, ByVal currentValue As String) As String
        Return GetInputText($"txtName{connectionId}", 50, 100, currentValue)
    End Function

    ''' <summary>
    ''' Builds a text input whose name and id are the given ID; the current value is HTML-encoded,
    ''' so quotes or angle brackets in names or secrets cannot break the markup.
    ''' </summary>
    Private Function GetInputText(ByVal id As String, ByVal inputSize As Integer, ByVal maxLength As Integer, ByVal currentValue As String) As String
        Return $"<input type=""text"" class=""saveHistory Text"" name=""{id}"" id=""{id}"" size=""{inputSize}"" " +
                   $"maxlength=""{maxLength}"" onchange=""SysResetInvalidFlag('{id}');"" onblur=""SysInputOnBlur(this)"" " +
                   $"onfocus=""SysInputOnFocus(this);"" value=""{System.Web.HttpUtility.HtmlEncode(currentValue)}"">"
    End Function
End Class
