' Builds the parameter input form for an easy list and fills the supplied card row with one card
' field per parameter, grouped into columns and sections. GenerateUI is the entry point. It first
' records which parameters reference earlier ones through @Pn in their SQL, then blocks or clears
' dependent values, and only then creates the controls, because GetInputField and ResolveCriteria
' read the shared sets mParents, mHasChildren, mBlocked and mIgnoreValue. Child lists and browser
' filters get earlier parameter values substituted as SQL literals. A hidden snapshot of parent
' values lets the next postback notice a changed parent and drop the stale child value.
Imports System.Web
Imports System.Web.UI
Imports Exact.Web.UI.Controls
Imports Exact.Data
Imports Exact.Core

Public Class ParameterScreenHelper
    ''' <summary>
    ''' Column layout of one browser definition, parsed by GetBrowserResultColumn. GetBrowseField
    ''' uses it to set the browser's result columns and to look up the reference text shown beside
    ''' the chosen key.
    ''' </summary>
    Private Class BrowserResultInfo
        Public Property ShowKey As Boolean 'When true, column is Stam.ID,Stam.Hid ; Id,HID should be shown as reference value
        Public Property TableName As String
        Public Property ResultColumns As String
        Public Property Column_ID As String
        Public Property Column_ShowKeyColumn As String
        Public Property Column_RefValue As String

        ''' <summary>
        ''' A reference lookup needs both a table and a column to select; when either is missing the
        ''' browse field keeps an empty RefValue.
        ''' </summary>
        Public ReadOnly Property CanShowRefValue As Boolean
            Get
                Return Not String.IsNullOrEmpty(TableName) AndAlso Not String.IsNullOrEmpty(Column_RefValue)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Returns the same three columns a list source returns but no rows. Blocked combo, checkbox
    ''' and radio parameters get this query, so they render empty instead of querying without their
    ''' parent values.
    ''' </summary>
    Private Const EMPTY_LIST_SQL As String =
        "select '' as Waarde, '' as Omschrijving, 0 as TermID where 1 = 0"

    Private conn As Exact.Data.EDLConnection
    Private env As Exact.Core.Environment
    Private term As Exact.Core.Term
    Private IsPostBack As Boolean
    ''' <summary>
    ''' Overwritten from the definition in GenerateUI. It only affects the automatic section;
    ''' sections opened by a separator always show their header.
    ''' </summary>
    Private ShowSectionTitle As Boolean = True
    Private elWorker As EasyListWorker
    Private cr As CardRow
    Private ErrorMsg As BCErrorMessages
    Private CurrentJSONParameters As List(Of EasyListParameter)
    Private InWidget As Boolean

    ''' <summary>
    ''' Only stores the shared objects; nothing is built until GenerateUI runs.
    ''' </summary>
    Public Sub New(ByRef env As Exact.Core.Environment, ByRef conn As Exact.Data.EDLConnection, ByRef elWorker As EasyListWorker, ByRef cr As Exact.Web.UI.Controls.CardRow, ByRef ErrorMsg As Exact.Web.UI.Controls.BCErrorMessages)
        Me.env = env
        Me.conn = conn
        Me.elWorker = elWorker
        Me.cr = cr
        Me.ErrorMsg = ErrorMsg
        Me.term = env.Term
    End Sub

    ''' <summary>
    ''' Same as the three-argument overload with widget mode off, so ParameterSource returns 1 and
    ''' every field is editable.
    ''' </summary>
    Public Function GenerateUI(ByRef CurrentJSONParameters As List(Of EasyListParameter), ByVal IsPostBack As Boolean) As Boolean
        Return GenerateUI(CurrentJSONParameters, IsPostBack, False)
    End Function

    ''' <summary>
    ''' The dependency sets are only ever added to and never cleared, so a second call on the same
    ''' instance keeps what the first call recorded. Errors collected anywhere during the build
    ''' decide the return value.
    ''' </summary>
    Public Function GenerateUI(ByRef CurrentJSONParameters As List(Of EasyListParameter), ByVal IsPostBack As Boolean, ByVal InWidget As Boolean) As Boolean
        elWorker.InitList()
        Me.IsPostBack = IsPostBack
        Me.CurrentJSONParameters = CurrentJSONParameters
        Me.InWidget = InWidget

        Dim Params As List(Of ParameterInfo)
        ' Reading the parameter information can throw while it is parsed; the message is reported
        ' and no controls are built.
        Try
            Params = elWorker.EasyListRequestInfo.Parameters_Info

        Catch ex As Exception
            ErrorMsg.Errors.Add("Fout tijdens het parsen van de parameter informatie: ", ex.Message)
            Return False
        End Try

        ' Reaching this point means the query uses parameters, so an empty definition list is
        ' treated as an error.
        If Params Is Nothing OrElse Params.Count = 0 Then
            ErrorMsg.Errors.Add("De SQL Query bevat parameters. Deze zijn niet correct toegevoegd in de Easy List definitie.")
            Return False
        End If

        ' FindParam searches mAllParams, so it must be set before the dependency passes call it.
        mAllParams = Params
        ' Order matters: the graph must exist before ApplyDependencies can block children, and
        ' both must run before any field is created.
        BuildDependencies(Params)
        ApplyDependencies(Params)
        Dim cc As CardColumn = Nothing
        Dim cs As CardSection = Nothing
        ShowSectionTitle = elWorker.EasyListRequestInfo.ParametersShowSectionTitle
        Dim ValueCount As Integer = 0
        ' With one column, ValueCount never reaches Count + 1, so every entry lands in a single
        ' column.
        Dim MaxvaluePerColumn As Integer = Params.Count + 1

        Dim ColumnCount As Integer = 1
        Dim SectieCount As Integer = 1
        ' Separators count as entries too. Example: 5 entries and 2 columns gives Ceiling(2.5) =
        ' 3, so the first column holds 3 entries and the second holds 2.
        If elWorker.EasyListRequestInfo.ParametersNumberOfColumns > 1 AndAlso Params.Count > 1 Then
            MaxvaluePerColumn = CInt(Math.Ceiling(Params.Count / 2))
            cr.NumberOfColumns = elWorker.EasyListRequestInfo.ParametersNumberOfColumns
        End If


        For Each pi As ParameterInfo In Params
            ' Resetting cs makes the first field of a new column open a fresh section.
            If cc Is Nothing OrElse ValueCount = MaxvaluePerColumn Then
                cc = New CardColumn With {.ID = $"filterColumn{ColumnCount}"}
                cr.Controls.Add(cc)
                cs = Nothing
                ColumnCount += 1
            End If
            ValueCount += 1

            ' Returns Nothing only for separators; every other type yields a control or throws.
            Dim fld As BaseValidatedControl = GetInputField(pi)
            If fld Is Nothing Then
                ' A separator opens a new section whose header is always shown; an empty label
                ' falls back to a default caption.
                If String.IsNullOrWhiteSpace(pi.Label) Then
                    pi.Label = "Parameters"
                    pi.LabelTermID = 26031
                End If
                cs = GetCardSection(SectieCount, pi.Label, pi.LabelTermID, True)
                cc.Controls.Add(cs)
                SectieCount += 1
            Else
                ' Fields placed before any separator in a column share an automatic section whose
                ' header follows ShowSectionTitle.
                If cs Is Nothing Then
                    cs = GetCardSection(SectieCount, "Parameters", 26031, ShowSectionTitle)
                    cc.Controls.Add(cs)
                    SectieCount += 1
                End If

                If String.IsNullOrWhiteSpace(pi.Label) Then
                    pi.Label = "Parameter"
                    pi.LabelTermID = 3216
                End If

                ' IDs derive from ParamNumber, so two parameters with the same number would
                ' produce clashing control IDs.
                Dim cf As CardField = New CardField With {
                        .ID = $"cfParam{pi.ParamNumber}",
                        .Caption = pi.Label,
                        .CaptionID = pi.LabelTermID}

                ' In widget mode the source selector is rendered before the input itself.
                If InWidget Then
                    cf.Controls.Add(SourceCombo(pi))
                End If
                cf.Controls.Add(fld)
                ' Only dependent parameters carry the hidden parent snapshot, which
                ' ApplyDependencies reads back as param{n}_p on the next postback.
                If mParents.ContainsKey(pi.ParamNumber) Then
                    cf.Controls.Add(ParentSnapshotField(pi))
                End If
                cs.Controls.Add(cf)
            End If
        Next


        If ErrorMsg.Errors.Count > 0 Then
            ErrorMsg.Mode = BCErrorMessages.BCErrorMessagesMode.NormalError
        End If

        Return ErrorMsg.Errors.Count = 0
    End Function
    ''' <summary>
    ''' Creates the control for the parameter type, then applies the empty rule, enablement and
    ''' value. The value comes from the matching JSON entry unless ignored, then from
    ''' pi.CurrentValue, and browse fields may keep the value read from the request.
    ''' </summary>
    Private Function GetInputField(ByRef pi As ParameterInfo) As BaseValidatedControl
        Dim fld As BaseValidatedControl = Nothing

        Dim ControlID As String = $"param{pi.ParamNumber}"
        ' Only source 1 takes its value from this form. Any other source leaves the field disabled
        ' and empty.
        Dim IsOptional As Boolean = ParameterSource(pi.ParamNumber) <> 1
        Dim IsBlocked As Boolean = mBlocked.Contains(pi.ParamNumber)
        ' Clearing CurrentValue here also means RawValue returns "" for this parameter, so its own
        ' children see it as empty.
        Dim IgnoreValue As Boolean = IsOptional OrElse mIgnoreValue.Contains(pi.ParamNumber)

        If IgnoreValue Then
            pi.CurrentValue = Nothing
        End If

        If (pi.ParamType = ParameterInfo.ParamTypes.AmountField) Then
            fld = GetInputFieldNumeric(pi, ControlID)

        ElseIf (pi.ParamType = ParameterInfo.ParamTypes.Browser) Then
            fld = GetBrowseField(pi, ControlID, IgnoreValue)

        ElseIf (pi.ParamType = ParameterInfo.ParamTypes.ComboBox) Then
            fld = GetComboBox(pi, ControlID)

        ElseIf (pi.ParamType = ParameterInfo.ParamTypes.DateField) Then
            fld = GetDateField(pi, ControlID)

        ElseIf (pi.ParamType = ParameterInfo.ParamTypes.IntegerField) Then
            fld = GetInputFieldNumeric(pi, ControlID)

        ElseIf (pi.ParamType = ParameterInfo.ParamTypes.CheckboxFieldHorizontal OrElse pi.ParamType = ParameterInfo.ParamTypes.CheckboxFieldVertical) Then
            fld = GetCheckboxList(pi, ControlID)

        ElseIf (pi.ParamType = ParameterInfo.ParamTypes.RadioButtonHorizontal OrElse pi.ParamType = ParameterInfo.ParamTypes.RadioButtonVertical) Then
            fld = GetRadiobuttonList(pi, ControlID)

        ElseIf (pi.ParamType = ParameterInfo.ParamTypes.Seperator) Then
            fld = Nothing

        ElseIf (pi.ParamType = ParameterInfo.ParamTypes.Text) Then
            fld = GetInputFieldText(pi, ControlID)


        Else
            ' This exception is not caught in GenerateUI and propagates to the caller.
            Throw New NotImplementedException("ParamType not implemented: " & pi.ParamType.ToString)
        End If

        If fld IsNot Nothing Then

            ' Blocked fields and fields filled from another source never fail the empty check.
            fld.AllowEmpty = Not pi.Mandatory OrElse IsBlocked OrElse IsOptional
            ' Parents post back on change so their children are rebuilt against the new value.
            If mHasChildren.Contains(pi.ParamNumber) Then
                fld.AutoPostBack = True
            End If

            If IsBlocked OrElse IsOptional Then
                fld.Enabled = False
            End If

            Dim ParamNr As Integer = pi.ParamNumber
            ' Single throws if two JSON entries share the same ID.
            If Not IgnoreValue AndAlso CurrentJSONParameters IsNot Nothing AndAlso CurrentJSONParameters.Exists(Function(x) x.ID = ParamNr) Then
                Dim CurrentValue As String = CurrentJSONParameters.Single(Function(x) x.ID = ParamNr).Value

                ' Dates and numbers are normalised through the environment's parsers before being
                ' stored on the parameter.
                If pi.ParamType = ParameterInfo.ParamTypes.DateField Then
                    If Not String.IsNullOrWhiteSpace(CurrentValue) Then
                        CurrentValue = env.ParseDateTime(CurrentValue)
                    End If

                ElseIf (pi.ParamType = ParameterInfo.ParamTypes.AmountField OrElse
                       pi.ParamType = ParameterInfo.ParamTypes.IntegerField) Then
                    If Not String.IsNullOrWhiteSpace(CurrentValue) Then
                        CurrentValue = env.ParseNumber(CurrentValue)
                    End If

                End If
                pi.CurrentValue = CurrentValue
            End If

            ' For browser parameters pi.CurrentValue may be Nothing while GetBrowseField has
            ' already set the value from the request; that value is kept.
            If pi.CurrentValue IsNot Nothing Then
                fld.Value = pi.CurrentValue
            ElseIf pi.ParamType = ParameterInfo.ParamTypes.Browser AndAlso fld.Value IsNot Nothing Then
                ' The browse field already holds the value read from the request.
            Else
                fld.Value = Nothing
                ' An empty mandatory field is always marked invalid, but it is only added to the
                ' error list on postback, so the first render shows the marker without failing.
                If pi.Mandatory AndAlso Not IsBlocked AndAlso Not IsOptional Then
                    fld.Valid = False
                    fld.ValidationError = term.ConstructTerm(1795, "Mandatory", pi.LabelTermID, ":" & pi.Label)
                    If IsPostBack Then
                        ErrorMsg.Errors.Add(fld.ValidationError)
                    End If
                End If
            End If
        End If

        Return fld
    End Function


    Private Function GetCardSection(ByVal index As Integer, ByVal caption As String, ByVal captionid As Integer, ShowSectionTitle As Boolean) As CardSection
        Dim cs As CardSection = New CardSection With {
            .ID = $"csParam{index}",
            .Caption = caption,
            .CaptionID = captionid
            }
        If Not ShowSectionTitle Then
            cs.ShowHeader = False
        End If
        Return cs
    End Function
    ''' <summary>
    ''' Amount fields validate as numbers with 2 digits; integer fields validate as integers with 0
    ''' digits.
    ''' </summary>
    Private Function GetInputFieldNumeric(ByRef pi As ParameterInfo, controlID As String) As InputField
        Dim value As InputField = New InputField() With {.ID = controlID}

        If pi.ParamType = ParameterInfo.ParamTypes.AmountField Then
            value.ValidationAs = ValidationAs.Number
            value.Digits = 2
        Else
            value.ValidationAs = ValidationAs.Integer
            value.Digits = 0
        End If

        Return value
    End Function
    Private Function GetInputFieldText(ByRef pi As ParameterInfo, controlID As String) As InputField
        Return New InputField() With {.ID = controlID, .ValidationAs = ValidationAs.String}
    End Function

    Private Function GetDateField(ByRef pi As ParameterInfo, controlID As String) As DateField
        Return New DateField() With {
            .ID = controlID
        }
    End Function
    Private Function GetComboBox(ByRef pi As ParameterInfo, controlID As String) As ComboBox
        Dim value As ComboBox = New ComboBox() With {.ID = controlID}

        ' On a blocked parameter ResolveCriteria returns EMPTY_LIST_SQL, so the combo shows no
        ' items.
        value.ListValues = ResolveCriteria(pi, False)
        Return value
    End Function
    Private Function GetCheckboxList(ByRef pi As ParameterInfo, controlID As String) As CheckBoxList

        Dim value As New CheckBoxList With {.ID = controlID}

        If pi.ParamType = ParameterInfo.ParamTypes.CheckboxFieldHorizontal Then
            value.Layout = Orientation.Horizontal
        Else
            value.Layout = Orientation.Vertical
        End If

        ' The list source is resolved the same way as for combo boxes, including the empty list
        ' when blocked.
        value.ListValues = ResolveCriteria(pi, False)
        Return value
    End Function

    Private Function GetRadiobuttonList(ByRef pi As ParameterInfo, controlID As String) As RadioButtonList
        Dim value As New RadioButtonList With {.ID = controlID}

        If pi.ParamType = ParameterInfo.ParamTypes.RadioButtonHorizontal Then
            value.Layout = Orientation.Horizontal
        Else
            value.Layout = Orientation.Vertical
        End If

        value.ListValues = ResolveCriteria(pi, False)
        Return value
    End Function

    ''' <summary>
    ''' The value is read from the request rather than the definition. On postback the posted form
    ''' field wins over the query string. On first load the query string key param{n} is tried
    ''' first, then P{n}. The reference text and the where clause are then added from the browser
    ''' definition.
    ''' </summary>
    Private Function GetBrowseField(ByRef pi As ParameterInfo, controlID As String, IgnoreValue As Boolean) As BrowseField
        Dim value As BrowseField = New BrowseField() With {
            .ID = controlID,
            .BrowserName = pi.BrowserName,
            .BrowserNewButton = False,
            .BrowserEnableEdit = False,
            .InputHidden = True,
            .ShowReference = ShowReference.Yes,
            .RefShowKey = False
        }
        Dim BrowserResultInfo As BrowserResultInfo = GetBrowserResultColumn(pi.BrowserName)
        If BrowserResultInfo IsNot Nothing Then
            value.BrowserResultColumns = BrowserResultInfo.ResultColumns
        End If

        Dim CurrentValue As Object = Nothing
        If Not IgnoreValue Then
            If IsPostBack Then
                If Not String.IsNullOrWhiteSpace(HttpContext.Current.Request.Form(value.ID)) Then
                    CurrentValue = HttpContext.Current.Request.Form(value.ID)
                ElseIf Not String.IsNullOrWhiteSpace(HttpContext.Current.Request.QueryString(value.ID)) Then
                    CurrentValue = HttpContext.Current.Request.QueryString(value.ID)
                End If
            Else
                If Not String.IsNullOrWhiteSpace(HttpContext.Current.Request.QueryString(value.ID)) Then
                    CurrentValue = HttpContext.Current.Request.QueryString(value.ID)
                ElseIf Not String.IsNullOrWhiteSpace(HttpContext.Current.Request.QueryString($"P{pi.ParamNumber}")) Then
                    CurrentValue = HttpContext.Current.Request.QueryString($"P{pi.ParamNumber}")
                End If
            End If
        End If

        value.Value = CurrentValue

        If value.Value IsNot Nothing AndAlso BrowserResultInfo IsNot Nothing Then
            Dim RefValue As String = ""
            If BrowserResultInfo.CanShowRefValue Then
                ' Without a show-key column a single scalar is read. With one, e.g. result columns
                ' "ID,Code,Name", the key and the reference value are joined as "Code - Name".
                If String.IsNullOrWhiteSpace(BrowserResultInfo.Column_ShowKeyColumn) Then
                    ' Geen show-key column
                    Dim Obj As Object = conn.QueryUnsecure($"select top 1 {BrowserResultInfo.Column_RefValue} from {BrowserResultInfo.TableName} where {BrowserResultInfo.Column_ID} = @P1", value.Value, EDLQueryOptions.Text)
                    If Obj IsNot Nothing Then
                        RefValue = Obj
                    End If
                Else
                    Dim Obj As Object = conn.QueryUnsecure($"select top 1 {BrowserResultInfo.Column_ShowKeyColumn}, {BrowserResultInfo.Column_RefValue} from {BrowserResultInfo.TableName} where {BrowserResultInfo.Column_ID} = @P1", value.Value, EDLQueryOptions.Row)
                    If Obj IsNot Nothing Then
                        ' A numeric HID key is passed through Tools.FormatHumanID before it is
                        ' displayed.
                        If BrowserResultInfo.Column_ShowKeyColumn.ToUpper = "HID" OrElse BrowserResultInfo.Column_ShowKeyColumn.ToUpper.EndsWith(".HID") Then
                            If IsNumeric(Obj(0)) Then
                                Obj(0) = Tools.FormatHumanID(Obj(0))
                            End If

                        End If
                        RefValue = Obj(0) & " - " & Obj(1)
                    End If
                End If
            End If
            value.RefValue = RefValue
        End If
        ' With ForBrowser set, a blocked parameter yields "1 = 0", so the browser lists nothing
        ' until its parents have values.
        Dim DefaultWhereClause As String = ResolveCriteria(pi, True)
        If Not String.IsNullOrWhiteSpace(DefaultWhereClause) Then
            value.BrowserWhereClause = DefaultWhereClause
        End If
        Return value
    End Function


    ''' <summary>
    ''' mParents maps a child number to the distinct earlier numbers its SQL references.
    ''' mHasChildren holds referenced numbers. mBlocked holds children with an empty parent.
    ''' mIgnoreValue holds children whose value is discarded for this request.
    ''' </summary>
    Private mAllParams As List(Of ParameterInfo)
    Private ReadOnly mParents As New Dictionary(Of Integer, List(Of Integer))
    Private ReadOnly mHasChildren As New HashSet(Of Integer)
    Private ReadOnly mBlocked As New HashSet(Of Integer)
    Private ReadOnly mIgnoreValue As New HashSet(Of Integer)

    Private Shared ReadOnly ParamRefPattern As New System.Text.RegularExpressions.Regex("@P(\d+)(?![0-9])", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

    Private Sub BuildDependencies(ByRef params As List(Of ParameterInfo))
        For Each p As ParameterInfo In params

            If p.ParamType = ParameterInfo.ParamTypes.Seperator OrElse String.IsNullOrWhiteSpace(p.SQL) Then
                Continue For
            End If
            For Each m As System.Text.RegularExpressions.Match In ParamRefPattern.Matches(p.SQL)
                Dim refNum As Integer
                If Not Integer.TryParse(m.Groups(1).Value, refNum) Then
                    Continue For
                End If
                If refNum >= p.ParamNumber Then
                    ErrorMsg.Errors.Add($"Parameter {p.ParamNumber} gebruikt @P{refNum}. Een parameter mag alleen de waarde van een eerdere parameter gebruiken.")
                    Continue For
                End If
                ' FindParam skips separators, so a reference to a separator's number is reported
                ' as missing.
                If FindParam(refNum) Is Nothing Then
                    ErrorMsg.Errors.Add($"Parameter {p.ParamNumber} gebruikt @P{refNum}, maar die parameter bestaat niet.")
                    Continue For
                End If

                If Not mParents.ContainsKey(p.ParamNumber) Then
                    mParents.Add(p.ParamNumber, New List(Of Integer))
                End If
                If Not mParents(p.ParamNumber).Contains(refNum) Then
                    mParents(p.ParamNumber).Add(refNum)
                End If
                mHasChildren.Add(refNum)
            Next
        Next
    End Sub

    Private Sub ApplyDependencies(ByRef params As List(Of ParameterInfo))
        If mParents.Count = 0 Then
            Return
        End If

        For Each p As ParameterInfo In params.Where(Function(x) mParents.ContainsKey(x.ParamNumber)).OrderBy(Function(x) x.ParamNumber)
            If mParents(p.ParamNumber).Any(Function(nr) String.IsNullOrEmpty(RawValue(FindParam(nr)))) Then
                p.CurrentValue = Nothing
                mBlocked.Add(p.ParamNumber)
                mIgnoreValue.Add(p.ParamNumber)
            ElseIf IsPostBack Then
                ' A mismatch with the posted snapshot means a parent changed since the form was
                ' rendered. The child's value is dropped, but the field stays enabled. On first
                ' load no comparison is made.
                Dim posted As String = HttpContext.Current.Request.Form($"param{p.ParamNumber}_p")
                ' A missing hidden field compares as "", so a child that had no snapshot before
                ' resets once its parents have values.
                If posted Is Nothing Then posted = ""
                If posted <> ParentSnapshot(p) Then
                    p.CurrentValue = Nothing
                    mIgnoreValue.Add(p.ParamNumber)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parent values are joined in the order the references first appear in the SQL; parents with
    ''' values "A" and "5" give "A|5".
    ''' </summary>
    Private Function ParentSnapshot(ByRef pi As ParameterInfo) As String
        If Not mParents.ContainsKey(pi.ParamNumber) Then
            Return ""
        End If

        Dim parts As New List(Of String)
        For Each x As Integer In mParents(pi.ParamNumber)
            parts.Add(RawValue(FindParam(x)))
        Next
        Return String.Join("|", parts)
    End Function

    Private Function ParentSnapshotField(ByRef pi As ParameterInfo) As LiteralControl
        Dim id As String = $"param{pi.ParamNumber}_p"
        ' Attribute encoding keeps quotes in parent values from breaking the hidden input's
        ' markup.
        Dim value As String = System.Web.HttpUtility.HtmlAttributeEncode(ParentSnapshot(pi))
        Return New LiteralControl($"<input type=""hidden"" name=""{id}"" id=""{id}"" value=""{value}"" />")
    End Function

    Private Function ResolveCriteria(ByRef pi As ParameterInfo, ForBrowser As Boolean) As String
        If mBlocked.Contains(pi.ParamNumber) Then
            Return If(ForBrowser, "1 = 0", EMPTY_LIST_SQL)
        End If
        If String.IsNullOrWhiteSpace(pi.SQL) Then
            Return pi.SQL
        End If

        Dim Logic As String = pi.SQL
        Dim Logic_tmp As String = ParamRefPattern.Replace(Logic, Function(m) ParamLiteral(m, Logic))
        Return DynamicValues.ResolveSql(env, Logic_tmp)
    End Function

    ''' <summary>
    ''' References that do not parse or point to no parameter are left in the SQL as written.
    ''' Integer and amount parameters are flagged numeric, and whether the match sits inside quotes
    ''' is passed on so the literal fits its position.
    ''' </summary>
    Private Function ParamLiteral(ByVal m As System.Text.RegularExpressions.Match, ByVal input As String) As String
        Dim n As Integer
        If Not Integer.TryParse(m.Groups(1).Value, n) Then Return m.Value

        Dim p As ParameterInfo = FindParam(n)
        If p Is Nothing Then Return m.Value

        Dim isNumeric As Boolean = (p.ParamType = ParameterInfo.ParamTypes.IntegerField OrElse
                                    p.ParamType = ParameterInfo.ParamTypes.AmountField)
        Return DynamicValues.ToSqlLiteral(RawValue(p), isNumeric, DynamicValues.IsInsideQuotes(input, m.Index))
    End Function

    ''' <summary>
    ''' Returns "" for a missing parameter or value. Dates use a fixed sortable format, so the
    ''' snapshot and the SQL literal do not depend on culture.
    ''' </summary>
    Private Function RawValue(ByRef p As ParameterInfo) As String
        If p Is Nothing OrElse p.CurrentValue Is Nothing Then Return ""
        If p.ParamType = ParameterInfo.ParamTypes.DateField Then
            Return CDate(p.CurrentValue).ToString("yyyy-MM-ddTHH:mm:ss")
        End If
        Return If(p.CurrentValueFormatted(), "")
    End Function

    ''' <summary>
    ''' Separators are excluded and the first matching number wins.
    ''' </summary>
    Private Function FindParam(ByVal paramNumber As Integer) As ParameterInfo
        If mAllParams Is Nothing Then Return Nothing
        Return mAllParams.FirstOrDefault(Function(x) x.ParamType <> ParameterInfo.ParamTypes.Seperator AndAlso x.ParamNumber = paramNumber)
    End Function

    ''' <summary>
    ''' Outside a widget this always returns 1. In a widget, the posted paramsrc{n} value wins when
    ''' it is an integer, then the JSON entry's Source, and otherwise 1.
    ''' </summary>
    Public Function ParameterSource(paramNumber As Integer) As Integer

        If Not InWidget Then
            ' EasyList geen widget = enkel uit de definitie halen
            Return 1
        End If

        Dim CurrentValue As String = HttpContext.Current.Request.Form($"paramsrc{paramNumber}")
        If Not String.IsNullOrWhiteSpace(CurrentValue) Then
            Dim NumericValue As Integer
            If Integer.TryParse(CurrentValue, NumericValue) Then
                Return NumericValue
            End If
        End If

        If CurrentJSONParameters IsNot Nothing Then
            Dim json As EasyListParameter = CurrentJSONParameters.Find(Function(x) x.ID = paramNumber)
            If json IsNot Nothing Then
                Return json.Source
            End If
        End If
        Return 1
    End Function
    ''' <summary>
    ''' Offers the values 1, 7 and 0. AutoPostBack makes a change rebuild the form, so the field's
    ''' enabled and empty state follow the new source.
    ''' </summary>
    Private Function SourceCombo(ByRef pi As ParameterInfo) As ComboBox
        Dim value As ComboBox = New ComboBox() With {
            .ID = $"paramsrc{pi.ParamNumber}"
        }
        value.AllowEmpty = False
        value.AutoPostBack = True

        value.ListItems.Add(New ListItem((1).ToString, "Value", 2514)) 'Value
        value.ListItems.Add(New ListItem((7).ToString, "URL parameter", 37670)) 'URL parameter
        value.ListItems.Add(New ListItem((0).ToString, "Default value", 26795)) 'Default value

        value.Value = ParameterSource(pi.ParamNumber).ToString
        Return value
    End Function
    ''' <summary>
    ''' Returns Nothing when no browser row matches the name. In the row read here, obj(0) holds
    ''' BrowseResultCol, obj(1) BrowseColInfo and obj(2) BrowseTables.
    ''' </summary>
    Private Function GetBrowserResultColumn(BrowserName As String) As BrowserResultInfo
        Dim value As BrowserResultInfo = Nothing
        'Het BrowserName van Lookupref is HR Dienstverbanden.Naam
        'De BrowseResultCol kan zijn 
        '- "HR Dienstverbanden.Hid" voor de definitie waar je de hid ziet en je de HID kiest.
        '- "Exact.Web.CRM.Contacten.Code" voor de browser waar je kies uit meerdere velden Achternaam dan wel Voornaam
        '- "HR Dienstverbanden.ID;HR Dienstverbanden.Hid", waarin ID de uiteindelijk return value is

        Dim QB As Exact.Data.QueryBuilder = New Exact.Data.QueryBuilder(conn)
        QB.Select = "BrowseResultCol, BrowseColInfo, BrowseTables"
        QB.From = "EbcBrowsers"
        QB.AppendWhereParameter("Name", 1)
        Dim obj As Object = conn.Query(QB, BrowserName, EDLQueryOptions.Row)
        If obj Is Nothing Then
            Return value
        End If

        value = New BrowserResultInfo() With {
            .TableName = obj(2),
            .ResultColumns = obj(0)
        }
        ' For a comma list: 1 part serves as both ID and reference, 2 parts give ID and reference,
        ' and 3 or more give ID, show key and reference, ignoring any further parts.
        If obj(0) IsNot Nothing Then
            Dim arr() As String = obj(0).ToString.Split(",")
            value.ShowKey = False
            value.Column_ID = arr(0)
            If arr.Length = 1 Then
                value.Column_RefValue = arr(0)
            ElseIf arr.Length = 2 Then
                value.Column_RefValue = arr(1)
            Else
                value.Column_ShowKeyColumn = arr(1)
                value.Column_RefValue = arr(2)
                value.ShowKey = True
            End If
            ' Without a table no show key is used, and CanShowRefValue is false as well.
            If String.IsNullOrWhiteSpace(value.TableName) Then
                value.ShowKey = False
            End If
        Else
            ' Without result columns, the first column of BrowseColInfo is used. With more than
            ' one ';' entry, e.g. "A,x;B,y", the second entry's first part "B" becomes ID,
            ' reference and result column.
            Dim arr() As String = obj(1).ToString.Split(";")
            value.Column_ID = arr(0).ToString.Split(",")(0)
            value.ShowKey = True
            If arr.Length > 1 Then
                value.ShowKey = False
                value.Column_ID = arr(1).ToString.Split(",")(0)
                value.Column_RefValue = value.Column_ID
                value.ResultColumns = value.Column_ID
            End If
        End If
        Return value
    End Function
End Class
