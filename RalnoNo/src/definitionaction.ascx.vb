' Drives the form for editing one action of a definition: the user picks an action assembly from
' the site's bin folder, then a class in it, a moment and the parameter values that class
' declares. Page_Load checks access and read-only state, remaps the data source action, and calls
' InitParams, which loads the chosen class, merges the posted parameter controls into ActionParams
' and writes them back as XML into the "Params" property before bc.Apply runs. InitControls then
' rebuilds the assembly and class lists and DrawParams creates one row of controls per declared
' parameter. The control IDs use the PREFIX_PAP_* prefixes plus the parameter name, so controls
' drawn in one request are read back by name on the next postback. The class instance, the
' parameter lists and the ParamsInitalized flag are shared between these steps, and the list of
' assembly names is cached in session.
Imports System
Imports System.Web.UI
Imports Exact.Data
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports Exact.Core
Imports Exact.Common
Imports RalnoNo.General
Imports RalnoNo.Actions
Partial Class RalnoNoDefinitionAction
    Inherits Base

    ''' <summary>
    ''' Instance of the selected action class, created by InitParams; its PossibleActionParams
    ''' decide which parameter rows are drawn.
    ''' </summary>
    Private iActionObject As IAction = Nothing
    ''' <summary>
    ''' Current parameter values: parsed from the "Params" XML, updated from the posted form and
    ''' serialized back into "Params".
    ''' </summary>
    Private ActionParams As List(Of ActionParam) = Nothing
    ''' <summary>
    ''' Parameters the loaded class declares; stays Nothing until InitParams loads the class, and
    ''' DrawParams draws nothing while it is Nothing.
    ''' </summary>
    Private PossibleActionParams As List(Of PossibleActionParam) = Nothing
    ''' <summary>
    ''' File names, without extension, of bin DLLs ending in ".actions.dll"; filled once per request
    ''' by LoadActionDLLs and shared with the session.
    ''' </summary>
    Private ActionDLLs As List(Of String) = Nothing
    ''' <summary>
    ''' Set as soon as InitParams passes its guard, so InitControls does not load the class and
    ''' re-read the form a second time in the same request.
    ''' </summary>
    Private ParamsInitalized As Boolean = False
    Private mDataHelper As DataHelper = Nothing

    ''' <summary>
    ''' InitParams reads Request.Form with these prefixes, while DrawPossiblActionParamField and the
    ''' GetInputField_* helpers write the same strings as literals; both sides must change together
    ''' or posted values are no longer found.
    ''' </summary>
    Private Const PREFIX_PAP_CARDFIELD As String = "cfPAP"
    Private Const PREFIX_PAP_COMBO As String = "cbPAP"
    Private Const PREFIX_PAP_FIXEDVALUE As String = "fvPAP"
    Private Const PREFIX_PAP_FIXEDVALUE_INSERTFIELD As String = "fvIMG"
    Private Const PREFIX_PAP_FIELDCODE As String = "fcPAP"
    Private Const PREFIX_PAP_ENVIRONMENT As String = "enPAP"

    ''' <summary>
    ''' Created on first use, so conn and env must be ready by then.
    ''' </summary>
    Private ReadOnly Property DataHelper() As DataHelper
        Get
            If mDataHelper Is Nothing Then
                mDataHelper = New DataHelper(conn, env)
            End If
            Return mDataHelper
        End Get
    End Property

    ''' <summary>
    ''' Makes the page read-only when the user lacks edit rights or the stored definition has status
    ''' "R" or "A"; it never sets ReadOnly back to False, so calling it again can only tighten the
    ''' state.
    ''' </summary>
    Private Sub SetReadOnly()
        If Not General.Security.HasDefinitionEditRights(env) Then
            Me.ReadOnly = True
        End If
        ' Without a DefID there is no definition row whose status could be checked.
        If bc.Prop("DefID").Value Is Nothing Then
            Return
        End If
        ' Reads the Status column of the RalnoNoDefs row whose ID equals DefID.
        Dim DefStatus As Object = DataHelper.SingleValue("RalnoNoDefs", "ID", bc.Prop("DefID").Value, "Status")
        If DefStatus = "R" OrElse DefStatus = "A" Then
            Me.ReadOnly = True
        End If
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.MultiBrowserSupport = True
        Me.AppUserLicenseType = UserLicenseType.AllUsers
        Me.AppSecurityLevel = 10
        RenderDirtyCheck = DirtyCheck.None
        IgnoreCallstack = True
    End Sub

    ''' <summary>
    ''' Order matters: read-only state, then action remapping, then InitParams (which updates
    ''' "Params" and may add errors), then bc.Apply, then the controls that depend on the applied
    ''' values.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not General.Security.HasPageAccess(env) Then
            Me.AccessDenied()
        End If

        ' First pass decides whether the remapping below applies; it runs again after bc.Apply so
        ' that a DefID filled by the apply is checked as well.
        SetReadOnly()

        ' An editable page opened without a data source action also needs a DefID in the query
        ' string, because a new action must belong to a definition.
        If Not Me.ReadOnly AndAlso bc.Action = BCDataSourceAction.Undefined AndAlso Request.QueryString("DefID") Is Nothing Then
            AccessDenied()
        End If

        ' Insert-new and save-new become Insert, and Delete becomes Save, so a request that
        ' succeeds still matches the Insert/Save test that sets DoClose further down.
        If Not Me.ReadOnly Then
            If bc.Action = BCDataSourceAction.InsertNew OrElse bc.Action = BCDataSourceAction.SaveNew Then
                bc.Action = BCDataSourceAction.Insert
            End If
            If bc.Action = BCDataSourceAction.Delete Then
                bc.Action = BCDataSourceAction.Save
            End If
        End If

        ' Parameters are read on first opening without an action and on every postback; if no
        ' class can be loaded, the class, moment and parameter sections are hidden and "Params" is
        ' cleared so old XML is not stored with the record.
        If bc.StartAction = BCDataSourceAction.Undefined OrElse IsPostBack Then
            If Not InitParams() Then
                cfClassName.Visible = False
                cfMoment.Visible = False
                csParams.Visible = False
                bc.Prop("Params").Value = Nothing
            End If
        End If

        ' Any error recorded so far, including mandatory-parameter errors from InitParams, turns
        ' an insert or refresh into Refresh, so bc.Apply does not insert the record.
        If bc.Action = BCDataSourceAction.InsertNew OrElse bc.Action = BCDataSourceAction.Insert OrElse bc.Action = BCDataSourceAction.SaveNew OrElse bc.Action = BCDataSourceAction.Refresh Then
            If bc.Errors.Count > 0 Then
                bc.Action = BCDataSourceAction.Refresh
            End If
        End If
        bc.Apply()
        SetReadOnly()
        ' Runs after bc.Apply because it reads Assembly, ClassName and Title as the apply left
        ' them.
        InitControls()
        If Not Me.ReadOnly Then
            ' DoClose is set only for an editable Insert or Save that finished without errors; a
            ' failed save leaves it unset.
            If bc.Action = BCDataSourceAction.Insert OrElse bc.Action = BCDataSourceAction.Save Then
                If bc.Errors.Count = 0 Then
                    DoClose.Value = 1
                End If
            End If
        End If
        RenderDirtyCheck = DirtyCheck.None
    End Sub

    ''' <summary>
    ''' Sets the header and the visibility of the order field, then rebuilds the assembly list, the
    ''' class list and the parameter rows from the current values.
    ''' </summary>
    Private Sub InitControls()
        ' Treated as an existing action on Browse, on Insert, or on Refresh when the page was
        ' opened with an action; everything else gets the "New" caption.
        If bc.Action = BCDataSourceAction.Browse OrElse bc.Action = BCDataSourceAction.Insert OrElse (bc.StartAction <> BCDataSourceAction.Undefined And bc.Action = BCDataSourceAction.Refresh) Then
            ' Existing action.
            hdr.Caption = term.ConstructTerm(10221, "Action", , CStr(bc.Prop("Title").Value))
            If bc.StartAction = BCDataSourceAction.Undefined Then
                cfActionOrder.Visible = False
            Else
                cfActionOrder.Visible = True
            End If
        Else
            ' New action.
            hdr.Caption = term.ConstructTerm(10221, "Action", 1355, ":New")
            cfActionOrder.Visible = False
        End If
        ' Only show ActionOrder when this action isn't new.
        If cfActionOrder.Visible Then
            ' Lists the actions of the same definition in ActionOrder order; DefID goes through
            ' conn.Literal instead of being concatenated raw.
            ActionOrder.ListValues = "select ActionOrder, Title from RalnoNoDefActions where DefID = " & _
                conn.Literal(bc.Prop("DefID").Value) & _
                " order by ActionOrder"
        End If
        If Me.ReadOnly Then
            btnSave.Visible = False
            btnDelete.Visible = False
        End If
        ' Assemblies come first because InitAssemblies clears Assembly.Value when the stored DLL
        ' is gone, and InitClassNames and InitParams then treat it as no selection.
        InitAssemblies()
        InitClassNames()
        ' Covers the case Page_Load skips: opened with an action and not a postback, e.g. the
        ' first display of an existing action, which needs its stored parameters loaded before
        ' drawing.
        If bc.StartAction <> BCDataSourceAction.Undefined AndAlso Not ParamsInitalized Then
            If Not InitParams() Then
                cfClassName.Visible = False
                cfMoment.Visible = False
                csParams.Visible = False
            End If
        End If
        DrawParams()
    End Sub

    ''' <summary>
    ''' Scans the bin folder only when the session has no "SectionDLLs" entry; the list object
    ''' itself is stored in session, so DLLs added to bin after the first scan do not appear for
    ''' that session.
    ''' </summary>
    Private Sub LoadActionDLLs()
        ' Get all available DLLs (only if user session required the full list).
        If ActionDLLs Is Nothing Then
            ActionDLLs = Nothing
            If Me.Session("SectionDLLs") IsNot Nothing Then
                ActionDLLs = TryCast(Me.Session("SectionDLLs"), List(Of String))
            End If
            If ActionDLLs Is Nothing Then
                ActionDLLs = New List(Of String)()
            End If
            If Me.Session("SectionDLLs") Is Nothing Then
                For Each DLL As String In System.IO.Directory.GetFiles(System.IO.Path.Combine(env.LocalRoot, "bin"))
                    If DLL.ToLower.EndsWith(".actions.dll") Then
                        Dim DLLFile As New System.IO.FileInfo(DLL)
                        ' Strips only the final extension, e.g. "Sales.Actions.dll" becomes
                        ' "Sales.Actions", which is the value later shown in the list and joined
                        ' with ".dll" to load the file.
                        Dim ClassName As String = DLLFile.Name.Substring(0, DLLFile.Name.Length - DLLFile.Extension.Length)
                        ActionDLLs.Add(ClassName)
                    End If
                Next
                Me.Session("SectionDLLs") = ActionDLLs
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the assembly list; if the stored assembly name matches no scanned DLL
    ''' (case-insensitively), the value is cleared and an error is added instead of keeping a name
    ''' that cannot be loaded.
    ''' </summary>
    Private Sub InitAssemblies()
        ' Check if current assembly is available.
        Dim CurrentValueFound As Boolean = False
        Dim CurrentValue As Object = Assembly.Value

        LoadActionDLLs()
        For Each ActionDLL As String In ActionDLLs
            Assembly.ListItems.Add(New Exact.Web.UI.Controls.ListItem(ActionDLL, ActionDLL))
            If CurrentValue IsNot Nothing AndAlso String.Compare(CType(CurrentValue, String), ActionDLL, True) = 0 Then
                CurrentValueFound = True
            End If
        Next
        If Not CurrentValueFound AndAlso CurrentValue IsNot Nothing Then
            Assembly.Value = Nothing
            bc.Errors.Add(String.Format(term.String(421119, ".NET assembly not found: {0}."), CurrentValue))
        End If
    End Sub

    ''' <summary>
    ''' Loads the action groups from the selected DLL and lists each group as a header item followed
    ''' by its actions; for the selected class it then fills the moment option, the description and
    ''' a default title.
    ''' </summary>
    Private Sub InitClassNames()
        If Assembly.Value Is Nothing Then
            cfMoment.Visible = False
            cfClassName.Visible = False
            Return
        End If
        Dim avActionGroups As SortedList(Of String, AvailableActionGroup) = ActionHelpers.LoadActionsFromDLL(env, System.IO.Path.Combine(env.LocalRoot, "bin", Assembly.Value & ".dll"))
        ' A DLL with no actions clears the class selection and list and hides the class and moment
        ' fields, so InitParams later returns False for lack of a class.
        If avActionGroups Is Nothing OrElse avActionGroups.Count = 0 Then
            bc.Errors.Add(term.String(421118, ".NET assembly does not contain actions."))
            ClassName.Value = Nothing
            ClassName.ListItems.Clear()
            cfMoment.Visible = False
            cfClassName.Visible = False
            Return
        Else
            cfClassName.Visible = True
            ' Once the page was opened with an action a specific class is required, so the empty
            ' choice is removed.
            If Not bc.StartAction = BCDataSourceAction.Undefined Then
                'mandatory specifc action when there are existing action or after doing insert
                ClassName.AllowEmpty = False
            End If
        End If
        For Each AvGroup As AvailableActionGroup In avActionGroups.Values
            ' Groups without actions are skipped, so no header appears without items under it.
            If AvGroup.Actions.Count <> 0 Then
                ' Group headers carry the value "-1" to distinguish them from the class-name
                ' values of real items.
                ClassName.ListItems.Add(New Exact.Web.UI.Controls.ListItem() With {.Value = "-1", .Caption = AvGroup.Group, .CaptionID = AvGroup.GroupTermID, .ListItemStyle = Exact.Web.UI.Controls.ListItemStyles.Group})
                For Each AvAction As AvailableAction In AvGroup.Actions.Values
                    ClassName.ListItems.Add(New Exact.Web.UI.Controls.ListItem() With {.Value = AvAction.ClassName, .Caption = AvAction.Title, .CaptionID = AvAction.TitleTermID, .ListItemStyle = Exact.Web.UI.Controls.ListItemStyles.Item})
                Next
            End If
        Next
        ' Finds the selected class by exact, case-sensitive ClassName; the first match wins, and
        ' IsMergeAction ends the outer loop too.
        If ClassName.Value IsNot Nothing Then
            Dim IsMergeAction As Boolean = False
            For Each AvGroup As AvailableActionGroup In avActionGroups.Values
                For Each AvAction As AvailableAction In AvGroup.Actions.Values
                    If AvAction.ClassName = CStr(ClassName.Value) Then
                        cfMoment.Visible = True
                        ' Exactly one moment option is added: "S" when the class handles single
                        ' documents, otherwise "M".
                        If AvAction.ImplementsSingleDocument Then
                            Moment.ListItems.Add(New Exact.Web.UI.Controls.ListItem("S", "After single document", 421111))
                        End If
                        If Not AvAction.ImplementsSingleDocument Then
                            Moment.ListItems.Add(New Exact.Web.UI.Controls.ListItem("M", "After creating all documentst", 421112))
                        End If
                        ClassNameDescription.Value = term.String(AvAction.DescriptionTermID, AvAction.Description)
                        ' The description becomes the title only when no title exists yet, so a
                        ' title the user typed is kept.
                        If ActionTitle.Value Is Nothing Then
                            ActionTitle.Value = term.String(AvAction.DescriptionTermID, AvAction.Description)
                        End If
                        IsMergeAction = True
                        Exit For
                    End If
                Next
                If IsMergeAction Then
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns False without loading anything when no assembly or class is chosen or the assembly
    ''' is not among the scanned bin DLLs; otherwise loads the class, merges posted values on a
    ''' postback, validates, and writes the merged list back to "Params" as XML.
    ''' </summary>
    Private Function InitParams() As Boolean
        ' IsBinActionDLL limits loading to names found by the bin scan.
        If Assembly.Value Is Nothing OrElse ClassName.Value Is Nothing OrElse Not IsBinActionDLL(CType(Assembly.Value, String)) Then
            Return False
        End If
        ' Set before the load is attempted, so a failed load is not retried by InitControls in the
        ' same request.
        ParamsInitalized = True
        Try
            iActionObject = ActionHelpers.LoadActionFromDLL(conn, env, System.IO.Path.Combine(env.LocalRoot, "bin", CType(Assembly.Value, String) & ".dll"), CType(ClassName.Value, String), Nothing)
            If iActionObject Is Nothing Then
                bc.Errors.Add(String.Format(term.String(421117, ".NET class not found: {0}."), ClassName.Value))
                Return False
            End If
        Catch ex As Exception
            ' The exception message is shown to the user next to the translated "Can't load .NET
            ' class" text.
            bc.Errors.Add(term.ConstructTerm(10009, "Can't load", 0, ":.NET class") & ": " & ex.Message)
            Return False
        End Try

        PossibleActionParams = iActionObject.PossibleActionParams
        ' Stored values come from the "Params" XML; empty or missing XML yields an empty list.
        If Not String.IsNullOrEmpty(bc.Prop("Params").Value) Then
            ActionParams = ActionHelpers.XML2Params(bc.Prop("Params").Value)
        End If
        If ActionParams Is Nothing Then
            ActionParams = New List(Of ActionParam)()
        End If
        If IsPostBack AndAlso PossibleActionParams IsNot Nothing Then
            Dim ParamValue As Object = Nothing
            For Each PAP As PossibleActionParam In PossibleActionParams
                Dim ParamType As ActionParam.ParamTypes
                ' The type combo posts the numeric value of ParamTypes (its items are built with
                ' CStr(CInt(...))), which Enum.TryParse accepts; an empty, blank or unparsable
                ' value becomes NotSet.
                Dim TmpParamType As Object = Request.Form.Item(PREFIX_PAP_COMBO & PAP.Name)
                If TmpParamType Is Nothing OrElse String.IsNullOrEmpty(CStr(TmpParamType)) OrElse String.IsNullOrWhiteSpace(CStr(TmpParamType)) Then
                    ParamType = ActionParam.ParamTypes.NotSet
                ElseIf Not [Enum].TryParse(Of ActionParam.ParamTypes)(CStr(TmpParamType), ParamType) Then
                    ParamType = ActionParam.ParamTypes.NotSet
                End If
                If ParamType = ActionParam.ParamTypes.FieldCode Then
                    'A field code for the source document is always used
                    ParamValue = Request.Form.Item(PREFIX_PAP_FIELDCODE & PAP.Name)
                ElseIf ParamType = ActionParam.ParamTypes.ConstantValue Then
                    ' A DateTime constant joins its date and time inputs with a space, e.g. date
                    ' "D" and time "T" give "D T"; when only one of them is posted, that one is
                    ' used alone.
                    If PAP.DataType = PossibleActionParam.DataTypes.DateTime Then
                        Dim DateValue As Object = Request.Form.Item(PREFIX_PAP_FIXEDVALUE & PAP.Name)
                        Dim TimeValue As Object = Request.Form.Item(PREFIX_PAP_FIXEDVALUE & PAP.Name & "Time")
                        If DateValue IsNot Nothing Then
                            ParamValue = DateValue
                            If TimeValue IsNot Nothing Then
                                ParamValue = ParamValue & " " & TimeValue
                            End If
                        Else
                            If TimeValue IsNot Nothing Then
                                ParamValue = TimeValue
                            End If
                        End If
                    Else
                        ParamValue = Request.Form.Item(PREFIX_PAP_FIXEDVALUE & PAP.Name)
                    End If
                ElseIf ParamType = ActionParam.ParamTypes.Environment Then
                    ParamValue = Request.Form.Item(PREFIX_PAP_ENVIRONMENT & PAP.Name)
                Else
                    ParamValue = Nothing
                End If
                ' Empty strings become Nothing, so an empty input counts as a missing value in the
                ' checks below.
                If ParamValue = "" Then
                    ParamValue = Nothing
                End If
                ' Fixed values are converted by data type through env and Tools; String values
                ' pass through unchanged.
                If ParamType = ActionParam.ParamTypes.ConstantValue Then
                    Select Case PAP.DataType
                        Case PossibleActionParam.DataTypes.Date, PossibleActionParam.DataTypes.DateTime
                            ParamValue = env.ParseDateTime(ParamValue)
                        Case PossibleActionParam.DataTypes.Double
                            ParamValue = env.ParseNumber(CStr(ParamValue))
                        Case PossibleActionParam.DataTypes.GUID
                            ParamValue = Tools.ValidateGuid(CStr(ParamValue))
                        Case PossibleActionParam.DataTypes.Integer
                            ParamValue = Tools.ValidateInt(CStr(ParamValue), Nothing)
                        Case PossibleActionParam.DataTypes.YesNo, PossibleActionParam.DataTypes.NoYes
                            ParamValue = Tools.ValidateBoolean(CStr(ParamValue))
                    End Select
                End If
                ' An environment value is kept only when it equals a code the environment combo
                ' offers for that data type ("0" for dates, "1" for GUID and Documents, "2" for
                ' Integer, "3" or "4" for String); other codes and other data types become
                ' Nothing.
                If ParamType = ActionParam.ParamTypes.Environment Then
                    Select Case PAP.DataType
                        Case PossibleActionParam.DataTypes.Date, PossibleActionParam.DataTypes.DateTime
                            If Not ParamValue Is Nothing AndAlso Not ParamValue = "0" Then
                                ParamValue = Nothing
                            End If
                        Case PossibleActionParam.DataTypes.GUID
                            If Not ParamValue Is Nothing AndAlso Not ParamValue = "1" Then
                                ParamValue = Nothing
                            End If
                        Case PossibleActionParam.DataTypes.Integer
                            If Not ParamValue Is Nothing AndAlso Not ParamValue = "2" Then
                                ParamValue = Nothing
                            End If
                        Case PossibleActionParam.DataTypes.[String]
                            If Not ParamValue Is Nothing AndAlso Not ParamValue = "3" AndAlso Not ParamValue = "4" Then
                                ParamValue = Nothing
                            End If
                        Case PossibleActionParam.DataTypes.Documents
                            If Not ParamValue Is Nothing AndAlso Not ParamValue = "1" Then
                                ParamValue = Nothing
                            End If
                        Case Else
                            ParamValue = Nothing
                    End Select
                End If
                ' Matches by name, case-insensitively: an existing entry is overwritten even with
                ' Nothing, a new entry is added only when it has a value, and entries the class no
                ' longer declares are left in the list.
                Dim ParamFound As Boolean = False
                If ActionParams IsNot Nothing Then
                    For Each AParam As ActionParam In ActionParams
                        If String.Compare(AParam.Name, PAP.Name, True) = 0 Then
                            AParam.Value = ParamValue
                            AParam.ParamType = ParamType
                            ParamFound = True
                            Exit For
                        End If
                    Next
                End If
                If Not ParamFound Then
                    If ParamValue IsNot Nothing Then
                        ActionParams.Add(New ActionParam() With {.Name = PAP.Name, .Value = ParamValue, .ParamType = ParamType})
                    End If
                End If
                ' Error when a mandatory parameter has no value, or an optional one has a type
                ' chosen but no value, e.g. an optional parameter set to "Field code" with an
                ' empty field-code combo.
                If (PAP.Mandatory AndAlso ParamValue Is Nothing) OrElse (Not PAP.Mandatory AndAlso ParamValue Is Nothing AndAlso Not ParamType = ActionParam.ParamTypes.NotSet) Then
                    ' Page_Load has already turned InsertNew and SaveNew into Insert on an
                    ' editable page, so in practice this fires on Insert and Refresh.
                    If bc.Action = BCDataSourceAction.InsertNew OrElse bc.Action = BCDataSourceAction.Insert OrElse bc.Action = BCDataSourceAction.SaveNew OrElse bc.Action = BCDataSourceAction.Refresh Then
                        bc.Errors.Add(term.ConstructTerm(1795, "Mandatory", PAP.CaptionTermID, ":" & PAP.Caption))
                    End If
                End If
            Next
        Else
            ' Outside a postback the stored values are kept, unless the class declares no
            ' parameters, in which case "Params" is cleared below.
            If PossibleActionParams Is Nothing Then
                ActionParams = Nothing
            End If
        End If
        ' Errors turn an insert into Refresh so the record is not stored; Page_Load repeats this
        ' check just before bc.Apply.
        If bc.Action = BCDataSourceAction.SaveNew OrElse bc.Action = BCDataSourceAction.InsertNew OrElse bc.Action = BCDataSourceAction.Insert Then
            If bc.Errors.Count > 0 Then
                bc.Action = BCDataSourceAction.Refresh
            End If
        End If
        If ActionParams IsNot Nothing Then
            bc.Prop("Params").Value = ActionHelpers.Params2XML(ActionParams)
        Else
            bc.Prop("Params").Value = Nothing
        End If
        Return True
    End Function

    ''' <summary>
    ''' Case-insensitive lookup in the scanned list, which is loaded first if this request has not
    ''' loaded it yet.
    ''' </summary>
    Private Function IsBinActionDLL(ByVal Name As String) As Boolean
        LoadActionDLLs()
        Return ActionDLLs.Exists(Function(DLL) String.Compare(DLL, Name, True) = 0)
    End Function

    ''' <summary>
    ''' Draws one row per declared parameter, using its stored value or, when none exists, a blank
    ''' NotSet placeholder so every row gets its controls.
    ''' </summary>
    Private Sub DrawParams()
        If csParams.Visible AndAlso Not PossibleActionParams Is Nothing AndAlso Not PossibleActionParams.Count = 0 Then
            For Each PAP As PossibleActionParam In PossibleActionParams
                Dim AParam As ActionParam = Nothing
                If ActionParams IsNot Nothing Then
                    For Each ExistingParam As ActionParam In ActionParams
                        If String.Compare(ExistingParam.Name, PAP.Name, True) = 0 Then
                            AParam = ExistingParam
                            Exit For
                        End If
                    Next
                End If
                If AParam Is Nothing Then
                    AParam = New ActionParam()
                    AParam.Value = Nothing
                    AParam.Name = PAP.Name
                    AParam.ParamType = ActionParam.ParamTypes.NotSet
                End If
                DrawPossiblActionParamField(PAP, AParam)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored type for a parameter name (case-insensitive) or NotSet when the list or
    ''' the entry is missing; used to preselect the type combo.
    ''' </summary>
    Private Function GetComboValueTypeValue(ByVal Name As String) As ActionParam.ParamTypes
        If ActionParams Is Nothing Then
            Return ActionParam.ParamTypes.NotSet
        End If
        For Each AParam As ActionParam In ActionParams
            If String.Compare(AParam.Name, Name, True) = 0 Then
                Return AParam.ParamType
            End If
        Next
        Return ActionParam.ParamTypes.NotSet
    End Function

    ''' <summary>
    ''' Builds one card field per parameter holding a type combo and, depending on the data type, a
    ''' fixed-value input, a field-code combo and an environment combo; the definition's columns are
    ''' queried again for each parameter.
    ''' </summary>
    Private Sub DrawPossiblActionParamField(ByVal pap As PossibleActionParam, ByVal currentParam As ActionParam)
        Dim qb As New Exact.Data.QueryBuilder(Me.conn)
        qb.Select = "Alias, DataType"
        qb.From = "RalnoNoDefColumns"
        ' Parameter 1 is bound to the DefID passed to conn.Query below.
        qb.AppendWhereParameter("DefID", 1)
        qb.OrderBy = "Alias"
        Dim RalnoNoDefColumns As Object = Me.conn.Query(qb, bc.Prop("DefID").Value)

        Dim cf As New CardField
        cf.ID = "cfPAP" & pap.Name
        cf.Caption = pap.Caption
        cf.CaptionID = pap.CaptionTermID

        Dim cb As New Exact.Web.UI.Controls.ComboBox
        With cb
            .ID = "cbPAP" & pap.Name
            .Value = GetComboValueTypeValue(pap.Name)
            .AllowEmpty = Not pap.Mandatory
            .ValidationAs = ValidationAs.Integer
            .Width = "150px;"
            ' Offered types by data type: Documents only Environment; GUID Field code and
            ' Environment; Double, YesNo and NoYes Field code and Fixed value; all other types all
            ' three.
            If Not pap.DataType = PossibleActionParam.DataTypes.Documents Then
                .ListItems.Add(New Exact.Web.UI.Controls.ListItem(CStr(CInt(ActionParam.ParamTypes.FieldCode)), "Field code", 421020))
            End If
            If Not pap.DataType = PossibleActionParam.DataTypes.GUID AndAlso Not pap.DataType = PossibleActionParam.DataTypes.Documents Then
                .ListItems.Add(New Exact.Web.UI.Controls.ListItem(CStr(CInt(ActionParam.ParamTypes.ConstantValue)), "Fixed value", 40413))
            End If
            If Not pap.DataType = PossibleActionParam.DataTypes.Double AndAlso Not pap.DataType = PossibleActionParam.DataTypes.YesNo AndAlso Not pap.DataType = PossibleActionParam.DataTypes.NoYes Then
                .ListItems.Add(New Exact.Web.UI.Controls.ListItem(CStr(CInt(ActionParam.ParamTypes.Environment)), "Environment variable", 421122))
            End If
        End With

        cf.Controls.Add(cb)
        Select Case pap.DataType
            Case PossibleActionParam.DataTypes.Date
                ' Each input gets the stored value only when the stored type is ConstantValue, so
                ' a stored field code or environment code is not shown as a fixed value.
                cf.Controls.Add(Me.GetInputField_Date(pap, IIf(currentParam.ParamType = ActionParam.ParamTypes.ConstantValue, currentParam.Value, Nothing)))
            Case PossibleActionParam.DataTypes.DateTime
                cf.Controls.Add(Me.GetInputField_Date(pap, IIf(currentParam.ParamType = ActionParam.ParamTypes.ConstantValue, currentParam.Value, Nothing)))
                ' DateTime gets two inputs, fvPAP{Name} and fvPAP{Name}Time, matching the two form
                ' reads in InitParams; both receive the same stored value.
                cf.Controls.Add(Me.GetInputField_Time(pap, IIf(currentParam.ParamType = ActionParam.ParamTypes.ConstantValue, currentParam.Value, Nothing)))
            Case PossibleActionParam.DataTypes.Double
                cf.Controls.Add(Me.GetInputField_Double(pap, IIf(currentParam.ParamType = ActionParam.ParamTypes.ConstantValue, currentParam.Value, Nothing)))
            Case PossibleActionParam.DataTypes.Integer
                cf.Controls.Add(Me.GetInputField_Int(pap, IIf(currentParam.ParamType = ActionParam.ParamTypes.ConstantValue, currentParam.Value, Nothing)))
            Case PossibleActionParam.DataTypes.YesNo, PossibleActionParam.DataTypes.NoYes
                cf.Controls.Add(Me.GetInputField_Checkbox(pap, IIf(currentParam.ParamType = ActionParam.ParamTypes.ConstantValue, currentParam.Value, Nothing)))
            Case PossibleActionParam.DataTypes.[String]
                cf.Controls.Add(Me.GetInputField_String(pap, IIf(currentParam.ParamType = ActionParam.ParamTypes.ConstantValue, currentParam.Value, Nothing)))
                'Add insert button if not readonly
                If Not Me.ReadOnly Then cf.Controls.Add(Me.GetInputField_Insert(pap))
            Case PossibleActionParam.DataTypes.Documents, PossibleActionParam.DataTypes.GUID
                'Do nothing
        End Select

        ' Lists the definition's columns whose DataType text matches the parameter: "DateTime" for
        ' Date and DateTime, "Double", "Guid", "Integer", "Boolean" for YesNo and NoYes, and
        ' "String".
        If Not pap.DataType = PossibleActionParam.DataTypes.Documents Then
            Dim cb2 As New Exact.Web.UI.Controls.ComboBox
            With cb2
                .ID = "fcPAP" & pap.Name
                If currentParam.ParamType = ActionParam.ParamTypes.FieldCode Then
                    .Value = currentParam.Value
                End If
                .AllowEmpty = True
                If Not RalnoNoDefColumns Is Nothing Then
                    ' The query result is used as a two-dimensional array: column 0 is Alias and
                    ' column 1 is DataType, with rows in Alias order; UBound gives the last row
                    ' index.
                    For ci As Integer = 0 To UBound(RalnoNoDefColumns)
                        If pap.DataType = PossibleActionParam.DataTypes.Date OrElse pap.DataType = PossibleActionParam.DataTypes.DateTime Then
                            If RalnoNoDefColumns(ci, 1) = "DateTime" Then
                                .ListItems.Add(New Exact.Web.UI.Controls.ListItem(RalnoNoDefColumns(ci, 0).ToString(), RalnoNoDefColumns(ci, 0).ToString()))
                            End If
                        ElseIf pap.DataType = PossibleActionParam.DataTypes.Double Then
                            If RalnoNoDefColumns(ci, 1) = "Double" Then
                                .ListItems.Add(New Exact.Web.UI.Controls.ListItem(RalnoNoDefColumns(ci, 0).ToString(), RalnoNoDefColumns(ci, 0).ToString()))
                            End If
                        ElseIf pap.DataType = PossibleActionParam.DataTypes.GUID Then
                            If RalnoNoDefColumns(ci, 1) = "Guid" Then
                                .ListItems.Add(New Exact.Web.UI.Controls.ListItem(RalnoNoDefColumns(ci, 0).ToString(), RalnoNoDefColumns(ci, 0).ToString()))
                            End If
                        ElseIf pap.DataType = PossibleActionParam.DataTypes.Integer Then
                            If RalnoNoDefColumns(ci, 1) = "Integer" Then
                                .ListItems.Add(New Exact.Web.UI.Controls.ListItem(RalnoNoDefColumns(ci, 0).ToString(), RalnoNoDefColumns(ci, 0).ToString()))
                            End If
                        ElseIf pap.DataType = PossibleActionParam.DataTypes.YesNo OrElse pap.DataType = PossibleActionParam.DataTypes.NoYes Then
                            If RalnoNoDefColumns(ci, 1) = "Boolean" Then
                                .ListItems.Add(New Exact.Web.UI.Controls.ListItem(RalnoNoDefColumns(ci, 0).ToString(), RalnoNoDefColumns(ci, 0).ToString()))
                            End If
                        ElseIf pap.DataType = PossibleActionParam.DataTypes.[String] Then
                            If RalnoNoDefColumns(ci, 1) = "String" Then
                                .ListItems.Add(New Exact.Web.UI.Controls.ListItem(RalnoNoDefColumns(ci, 0).ToString(), RalnoNoDefColumns(ci, 0).ToString()))
                            End If
                        End If
                    Next
                End If
            End With
            cf.Controls.Add(cb2)
        End If

        ' Skipped for Double, YesNo and NoYes, matching the types whose type combo offers no
        ' environment option.
        If Not pap.DataType = PossibleActionParam.DataTypes.Double AndAlso Not pap.DataType = PossibleActionParam.DataTypes.NoYes AndAlso Not pap.DataType = PossibleActionParam.DataTypes.YesNo Then
            Dim cb3 As New Exact.Web.UI.Controls.ComboBox
            With cb3
                .ID = "enPAP" & pap.Name
                If currentParam.ParamType = ActionParam.ParamTypes.Environment Then
                    .Value = currentParam.Value
                End If
                .AllowEmpty = True
                ' These option codes are the only ones InitParams keeps for each data type, so
                ' adding an option here needs the matching case there.
                If pap.DataType = PossibleActionParam.DataTypes.Date OrElse pap.DataType = PossibleActionParam.DataTypes.DateTime Then
                    .ListItems.Add(New Exact.Web.UI.Controls.ListItem("0", "Current date", 25820))
                ElseIf pap.DataType = PossibleActionParam.DataTypes.GUID Then
                    .ListItems.Add(New Exact.Web.UI.Controls.ListItem("1", "Generated document (ID)", 421121))
                ElseIf pap.DataType = PossibleActionParam.DataTypes.Documents Then
                    .ListItems.Add(New Exact.Web.UI.Controls.ListItem("1", "Generated document (file)", 421188))
                ElseIf pap.DataType = PossibleActionParam.DataTypes.Integer Then
                    .ListItems.Add(New Exact.Web.UI.Controls.ListItem("2", "Current user (ID)", 37659))
                ElseIf pap.DataType = PossibleActionParam.DataTypes.[String] Then
                    .ListItems.Add(New Exact.Web.UI.Controls.ListItem("3", "Current user (Name)", 37660))
                    .ListItems.Add(New Exact.Web.UI.Controls.ListItem("4", "Current user (E-mail)", 421169))
                End If
            End With
            cf.Controls.Add(cb3)
        End If

        Me.csParams.Controls.Add(cf)
    End Sub

    Private Function GetInputField_Date(ByVal pap As PossibleActionParam, ByVal Value As Object) As DateField
        Dim papdate As New DateField
        ' The ID is the fixed-value prefix plus the parameter name, which InitParams reads for
        ' date and DateTime constants.
        papdate.ID = "fvPAP" & pap.Name
        papdate.Value = Value
        Return papdate
    End Function

    Private Function GetInputField_Time(ByVal pap As PossibleActionParam, ByVal Value As Object) As TimeField
        Dim pappar As New TimeField
        pappar.ID = "fvPAP" & pap.Name & "Time"
        pappar.Value = Value
        Return pappar
    End Function

    Private Function GetInputField_Checkbox(ByVal pap As PossibleActionParam, ByVal Value As Object) As CheckBox
        Dim pappar As New CheckBox
        pappar.ID = "fvPAP" & pap.Name
        pappar.Value = Value
        ' CStr of the comparison gives "True" for YesNo and "False" for NoYes as the checkbox's
        ' default.
        pappar.ValidationDefault = CStr(pap.DataType = PossibleActionParam.DataTypes.YesNo)

        Return pappar
    End Function

    Private Function GetInputField_String(ByVal pap As PossibleActionParam, ByVal Value As Object) As InputField
        Dim pappar As New InputField
        pappar.ID = "fvPAP" & pap.Name
        pappar.Value = Value
        pappar.AllowEmpty = True
        pappar.InputSize = "50"
        ' Fixed string values are limited to 255 characters in the input.
        pappar.MaxLength = "255"
        Return pappar
    End Function

    Private Function GetInputField_Insert(ByVal pap As PossibleActionParam) As Image
        Dim pappar As Image = New Image
        With pappar
            .ID = "fvIMG" & pap.Name
            .ImageSource = "insert.png"
            ' The client-side ShowInsert receives the ID of the string input fvPAP{Name} that
            ' GetInputField_String creates for the same parameter.
            .OnClick = "ShowInsert('fvPAP" & pap.Name & "');"
            .ToolTip = "Insert field code"
            .ToolTipID = 421172
        End With
        Return pappar
    End Function

    Private Function GetInputField_Int(ByVal pap As PossibleActionParam, ByVal Value As Object) As InputField
        Dim pappar As New InputField
        pappar.ID = "fvPAP" & pap.Name
        pappar.Value = Value
        pappar.AllowEmpty = True
        ' Integer validation on the client; InitParams still converts the posted text with
        ' Tools.ValidateInt.
        pappar.ValidationAs = ValidationAs.Integer
        Return pappar
    End Function

    Private Function GetInputField_Double(ByVal pap As PossibleActionParam, ByVal Value As Object) As InputField
        Dim pappar As New InputField
        pappar.ID = "fvPAP" & pap.Name
        pappar.Value = Value
        pappar.ValidationAs = ValidationAs.Numeric
        ' Numeric validation uses the "8NumberPrec2Signed" domain; InitParams converts the posted
        ' text with env.ParseNumber.
        pappar.ValidationDomain = "8NumberPrec2Signed"
        pappar.AllowEmpty = True

        Return pappar
    End Function

End Class
