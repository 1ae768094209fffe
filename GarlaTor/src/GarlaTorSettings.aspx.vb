' Lets administrators view and edit five company-level connection-string slots and two delegation
' flags, driven by a View/Edit/Save mode that is posted back in the Action field. Page_Load picks
' the mode, loads or validates and saves, sets read-only state, and then has InitUI show the Edit
' or Save button. Saving checks each slot: a name and string must be given together, reserved
' names are refused, the server must be reachable, and names may not repeat. Each slot is then
' stored as a 30-character padded name followed by the encrypted string. When loading in Edit
' mode, a name field is disabled if its name is referenced in Absences or RalnoNoDefs data; the
' TriState fields cache those checks for the request. Option Compare Text makes the = and Select
' Case string comparisons below case-insensitive.
Option Compare Text

Imports Exact.Core
Imports Exact.Common
Imports Exact.Web.UI.Controls
Imports Exact.Data
Imports GarlaTor.General
Imports GarlaTor.General.Models

''' <summary>
''' Settings page for the five connection slots AlreTorConnection1 to AlreTorConnection5 and the two
''' delegation switches.
''' </summary>
Public Class GarlaTorSettings
    Inherits Exact.Web.UI.Page.Base


#Region "Enums"
    ''' <summary>
    ''' These numbers are compared with Action.Value, a posted field, so they are the values the
    ''' client and server exchange to pick a mode.
    ''' </summary>
    Private Enum PageModes
        View = 0
        Edit = 1
        [Save] = 2
    End Enum

#End Region

#Region "Private variables"
    ''' <summary>
    ''' Set from env.IsAdmin in Page_Load, and every editing path checks it again before changing
    ''' anything.
    ''' </summary>
    Private AllowEditSettings As Boolean = False
    Private connStrings As New Dictionary(Of String, String)

    ''' <summary>
    ''' UseDefault means not yet checked. The InitSettingNameInUse methods resolve each flag to True
    ''' or False once per request, so checking five slots does not repeat the lookups.
    ''' </summary>
    Private mCheckEasyList As TriState = TriState.UseDefault
    Private mCheckWordMerge As TriState = TriState.UseDefault
    ''' <summary>
    ''' Holds -1 when the company setting is absent, and that value turns the Absences check off.
    ''' </summary>
    Private mEasyListRequestType As Integer = -1
#End Region

#Region "Methods"


    Private Sub Page_Init(ByVal sender As Object, _
       ByVal e As System.EventArgs) Handles Me.Init

        ' this property should be set to true if you want your page style to
        ' support the new multibrowser approach (recommended).
        Me.MultiBrowserSupport = True
        Me.AppSecurityLevel = 10
        Me.AppUserLicenseType = UserLicenseType.Activities

        Me.IgnoreCallStack = True

    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' This must run before the Action value is corrected and before any method that reads
        ' AllowEditSettings.
        AllowEditSettings = Me.env.IsAdmin

        ' fix action value if someone do not meet the required permissions
        If Not AllowEditSettings Then
            ' A non-admin who posts Edit or Save therefore falls into the View branch below.
            Me.Action.Value = PageModes.View
        End If

        If Me.term.Language = "NL" Then
            Me.ifEncrypted.Value = "De connectiestring wordt encrypted opgeslagen."
        Else
            Me.ifEncrypted.Value = "The connectionstring will be stored encrypted in the database."
        End If

        Me.ifExample1.Value = "Server=localhost;Database=A_Database;User Id=A_UserName;Password=A_Password;"

        Me.hdrProps.InnerHTML = String.Format("<b>{0}</b>: {1}", Me.term.String(3823, "Version"), General.Consts.GetVersion)

        ' the order in which the settings are loaded is important
        Select Case Me.Action.Value
            Case PageModes.View
                LoadSettings()
                SetReadOnly()
            Case PageModes.Edit
                SetReadOnly(False)
                LoadSettings()
            Case PageModes.Save
                ' After a successful save, Action is switched back to View before reloading, so
                ' LoadSettingConn masks the stored strings again.
                If ValidateSettings() Then
                    SaveSettings()
                    Me.Action.Value = PageModes.View
                    LoadSettings()
                    SetReadOnly()
                Else
                    ' On failure the slots are reloaded with GetConnectionString False, which
                    ' keeps the connection strings the user typed. For a slot with a stored
                    ' setting, the name field is reset to the stored name and its enabled state is
                    ' recalculated. Slots with no stored setting are left as typed.
                    SetReadOnly(False)
                    Me.Action.Value = PageModes.Edit
                    For index As Integer = 1 To 5
                        LoadSettingConn("AlreTorConnection" & index.ToString, String.Format("ifConnName{0}", index), String.Format("ifConnString{0}", index), False)
                    Next
                End If
        End Select

        ' This runs after the Select because the Save branch rewrites Action.Value to View or
        ' Edit.
        InitUI()

    End Sub

    Private Sub InitUI()
        Dim ctrls = Me.btnBar.Controls

        Select Case Me.Action.Value
            ' A leftover Save value is treated like View for the buttons.
            Case PageModes.View, PageModes.Save
                Me.btnEdit.Visible = AllowEditSettings
                Me.btnSave.Visible = False
            Case PageModes.Edit
                Me.btnEdit.Visible = False
                Me.btnSave.Visible = AllowEditSettings
        End Select
    End Sub

    ''' <summary>
    ''' Fills one slot's name and connection fields from the company setting, or clears both when
    ''' the setting is absent and GetConnectionString is True.
    ''' </summary>
    Private Sub LoadSettingConn(SettingName As String, ifName As String, ifConn As String, Optional GetConnectionString As Boolean = True)
        Dim AlreTorConnMngr = New ConnectionStringHelper()
        ' A Nothing result means the slot has no stored setting.
        Dim connString As ConnectionString = AlreTorConnMngr.GetConnectionString(Me.env, SettingName)

        If connString Is Nothing Then
            If GetConnectionString Then
                DirectCast(Me.Page.FindControl(ifName), InputField).Value = ""
                DirectCast(Me.Page.FindControl(ifConn), InputField).Value = ""
            End If
        Else
            If GetConnectionString Then
                DirectCast(Me.Page.FindControl(ifName), InputField).Value = connString.Name
            End If
            ' In Edit mode, a name that is referenced by other data is disabled, so it cannot be
            ' renamed through this page.
            If (AllowEditSettings AndAlso Me.Action.Value = PageModes.Edit) Then
                Dim ifName1 = DirectCast(Me.Page.FindControl(ifName), InputField)
                ifName1.Value = connString.Name
                ifName1.Enabled = Not SettingNameInUse(connString.Name)

                If GetConnectionString Then
                    DirectCast(Me.Page.FindControl(ifConn), InputField).Value = connString.ConnectionString
                End If
            Else
                ' Outside Edit mode, a fixed mask replaces the stored string, so the decrypted
                ' value is not written to the field.
                DirectCast(Me.Page.FindControl(ifConn), InputField).Value = "*********************"
            End If
        End If
    End Sub

    Private Sub InitSettingNameInUse_EasyList()
        If mCheckEasyList = TriState.UseDefault Then
            ' The stored value is converted to Integer with -1 as the default; any value of 0 or
            ' more turns the Absences lookup on.
            mEasyListRequestType = CType(Me.env.Setting(SettingType.Company, "AlreTorListRequestType", -1), Integer)
            If mEasyListRequestType > -1 Then
                mCheckEasyList = TriState.True
            Else
                mCheckEasyList = TriState.False
            End If
        End If
    End Sub


    Private Sub InitSettingNameInUse_WordMerge()
        If mCheckWordMerge = TriState.UseDefault Then
            ' Checks the schema for a Connection column on RalnoNoDefs; a non-Nothing result is
            ' treated as the column existing.
            Dim Sql = "select top 1 1 from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = 'RalnoNoDefs' and COLUMN_NAME = 'Connection'"
            If Me.conn.QueryUnsecure(Sql) IsNot Nothing Then
                mCheckWordMerge = TriState.True
            Else
                mCheckWordMerge = TriState.False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the name is found in Absences FreeTextField_03 for the configured request
    ''' type, or in the Connection column of RalnoNoDefs or RalnoNoDefLists. Each lookup runs only
    ''' if its flag resolved to True.
    ''' </summary>
    Private Function SettingNameInUse(connName As String) As Boolean
        InitSettingNameInUse_EasyList()
        InitSettingNameInUse_WordMerge()

        If mCheckEasyList = TriState.True Then
            Dim sql = "select top 1 ID from Absences (nolock) where Type = @P1 and FreeTextField_03 = @P2"
            If Me.conn.QueryUnsecure(sql, New Object() {mEasyListRequestType, connName}) IsNot Nothing Then
                Return True
            End If
        End If

        If mCheckWordMerge = TriState.True Then
            ' One argument fills both @P1 placeholders.
            Dim sql As String = "select 1 where exists(select * from RalnoNoDefs where Connection = @P1) or exists(select * from RalnoNoDefLists where Connection = @P1)"
            If Me.conn.QueryUnsecure(sql, connName) IsNot Nothing Then
                Return True
            End If
        End If

        Return False
    End Function
    Private Sub SaveSettingConn(SettingName As String, ifName As String, ifConn As String)
        Dim AlreTorConnMngr As ConnectionStringHelper = New ConnectionStringHelper()

        ' Stays Nothing unless both fields are filled, so a slot with either field blank is
        ' written back as Nothing.
        Dim newValue As String = Nothing

        Dim ConnName = CType(DirectCast(Me.Page.FindControl(ifName), InputField).Value, String)
        Dim ConnectionString = DirectCast(Me.Page.FindControl(ifConn), InputField).Value

        If Not String.IsNullOrWhiteSpace(ConnName) AndAlso Not String.IsNullOrWhiteSpace(ConnectionString) Then
            ' Encryption receives the name as typed, before the 30-character cut below.
            Dim encryptedConnString As String = AlreTorConnMngr.EncryptConnectionString(ConnectionString, ConnName)

            If ConnName.Length > 30 Then
                ConnName = Left(ConnName, 30)
            End If
            ' Fixed layout: for example, "Sales" becomes "Sales" plus 25 spaces, followed by the
            ' ciphertext. A 34-character name keeps only its first 30 characters.
            newValue = ConnName.PadRight(30) + encryptedConnString

        End If

        Me.env.Setting(SettingType.Company, SettingName) = newValue
    End Sub

    Private Sub LoadSettings()
        For index As Integer = 1 To 5
            LoadSettingConn("AlreTorConnection" & index.ToString, String.Format("ifConnName{0}", index), String.Format("ifConnString{0}", index), True)
        Next

        ' Both flags default to 1 when the company setting has never been written.
        Me.DelegationEnabledPersonalCard.Value = Me.env.Setting(SettingType.Company, "AlreTorDelPCEnabled", 1)
        Me.DelegationEnabledSearchResults.Value = Me.env.Setting(SettingType.Company, "AlreTorDelPSEnabled", 1)
    End Sub


    Private Sub SaveSettings()
        If AllowEditSettings Then
            For index As Integer = 1 To 5
                SaveSettingConn("AlreTorConnection" & index.ToString, String.Format("ifConnName{0}", index), String.Format("ifConnString{0}", index))
            Next

            Me.env.Setting(SettingType.Company, "AlreTorDelPCEnabled") = Me.DelegationEnabledPersonalCard.Value
            Me.env.Setting(SettingType.Company, "AlreTorDelPSEnabled") = Me.DelegationEnabledSearchResults.Value

            Try
                ' The whole session is cleared after the settings are written, and an exception
                ' here does not undo or stop the save.
                Me.Session.Clear()
            Catch ex As Exception

            End Try


        End If
    End Sub


    ''' <summary>
    ''' Non-admins are forced read-only whatever the caller passes.
    ''' </summary>
    Private Sub SetReadOnly(Optional bReadOnly As Boolean = True)
        If Not AllowEditSettings Then
            bReadOnly = True
        End If

        Me.ReadOnly = bReadOnly
    End Sub


    ''' <summary>
    ''' Checks run in this order: both fields blank is valid (an empty slot); exactly one blank is
    ''' an error; the name Synergy is reserved; a Globe division name is checked; and finally a live
    ''' connection test. The message goes back through errMsg.
    ''' </summary>
    Private Function ConnectionIsValid(ConnectieNr As String, ifName As String, ifConn As String, ByRef errMsg As String) As Boolean
        errMsg = ""

        Dim ConnName = CType(DirectCast(Me.Page.FindControl(ifName), InputField).Value, String)
        Dim ConnectionString As Object = DirectCast(Me.Page.FindControl(ifConn), InputField).Value

        If String.IsNullOrWhiteSpace(ConnName) AndAlso String.IsNullOrWhiteSpace(ConnectionString) Then
            Return True
        End If

        If String.IsNullOrWhiteSpace(ConnName) AndAlso Not String.IsNullOrWhiteSpace(ConnectionString) Then
            errMsg = "Connectie " & ConnectieNr & ": Naam ontbreekt"
            Return False
        End If
        If Not String.IsNullOrWhiteSpace(ConnName) AndAlso String.IsNullOrWhiteSpace(ConnectionString) Then
            errMsg = "Connectie " & ConnectieNr & ": Verplicht Connectie"
            Return False
        End If
        If String.Compare(ConnName, "Synergy", True) = 0 Then
            errMsg = "Connectie " & ConnectieNr & ": Naam Synergy voor connectie is gereserveerd"
            Return False
        End If
        ' For example, "Globe101" gives Divnr "101", which is looked up in bedryf. Plain "Globe"
        ' skips this check because its length is not over 5, and "Globe1234" skips it because its
        ' suffix is longer than 3 characters.
        If ConnName.Length > 5 AndAlso String.Compare(ConnName.Substring(0, 5), "Globe", True) = 0 Then
            Dim Divnr As String = ConnName.Substring(5)

            If Divnr.Length > 0 AndAlso Divnr.Length <= 3 Then
                Dim qryBuilder = New QueryBuilder(Me.conn)
                qryBuilder.Select = "bedrnr"
                qryBuilder.From = "bedryf"
                qryBuilder.AppendWhereParameter("bedrnr", 1)

                If Me.conn.Query(qryBuilder, Divnr) IsNot Nothing Then
                    errMsg = "Connectie " & ConnectieNr & ": Naam '" & ConnName & "' voor connectie is gereserveerd voor een Globe connectie voor divisie '" & Divnr & "'."
                    Return False
                End If
            End If
        End If

        Dim olesqlconn As System.Data.SqlClient.SqlConnection

        ' Opening the connection and running "select 1" shows that the server is reachable and the
        ' credentials are accepted. Any exception message becomes the validation error.
        Try
            olesqlconn = New System.Data.SqlClient.SqlConnection(ConnectionString)
            olesqlconn.Open()
            Dim cmdConnTest As New System.Data.SqlClient.SqlCommand("select 1", olesqlconn)
            cmdConnTest.ExecuteNonQuery()
            olesqlconn.Close()
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try

        Return True
    End Function

    Private Function ValidateSettings() As Boolean
        If Me.AllowEditSettings Then
            Dim errMsg = ""
            ' All five slots are checked even after one fails, so every error appears at once. The
            ' collected ErrorMsg.Errors count also decides the return value.
            If Not ConnectionIsValid("1", Me.ifConnName1.ID, Me.ifConnString1.ID, errMsg) Then
                Me.ifConnString1.Valid = False
                Me.ifConnString1.ValidationError = errMsg
                Me.ErrorMsg.Errors.Add(Me.ifConnString1.ValidationError)
            End If
            If Not ConnectionIsValid("2", Me.ifConnName2.ID, Me.ifConnString2.ID, errMsg) Then
                Me.ifConnString2.Valid = False
                Me.ifConnString2.ValidationError = errMsg
                Me.ErrorMsg.Errors.Add(Me.ifConnString2.ValidationError)
            End If
            If Not ConnectionIsValid("3", Me.ifConnName3.ID, Me.ifConnString3.ID, errMsg) Then
                Me.ifConnString3.Valid = False
                Me.ifConnString3.ValidationError = errMsg
                Me.ErrorMsg.Errors.Add(Me.ifConnString3.ValidationError)
            End If
            If Not ConnectionIsValid("4", Me.ifConnName4.ID, Me.ifConnString4.ID, errMsg) Then
                Me.ifConnString4.Valid = False
                Me.ifConnString4.ValidationError = errMsg
                Me.ErrorMsg.Errors.Add(Me.ifConnString4.ValidationError)
            End If
            If Not ConnectionIsValid("5", Me.ifConnName5.ID, Me.ifConnString5.ID, errMsg) Then
                Me.ifConnString5.Valid = False
                Me.ifConnString5.ValidationError = errMsg
                Me.ErrorMsg.Errors.Add(Me.ifConnString5.ValidationError)
            End If

            ' The duplicate-name check runs only when every slot passed its own checks.
            If Me.ErrorMsg.Errors.Count = 0 Then
                'Check duplicate
                Dim ConnList As List(Of String) = New List(Of String)
                Dim inpField As InputField

                For ConnNr As Integer = 1 To 5
                    Dim c = Me.FindControl("ifConnName" & ConnNr)
                    If c IsNot Nothing Then
                        inpField = TryCast(c, InputField)
                        If inpField IsNot Nothing Then
                            If inpField.Value IsNot Nothing Then
                                ' Names are lowercased, so "Sales" and "SALES" clash; the first
                                ' slot keeps the name and later ones are flagged.
                                If ConnList.Contains(inpField.Value.ToString.ToLower) Then
                                    inpField.Valid = False
                                    inpField.ValidationError = "Naam '" & inpField.Value & "' reeds in gebruik."
                                    Me.ErrorMsg.Errors.Add(inpField.ValidationError)
                                Else
                                    ConnList.Add(inpField.Value.ToString.ToLower)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' True only when no errors were collected in this request.
        Return Me.ErrorMsg.Errors.Count = 0
    End Function

#End Region

End Class
