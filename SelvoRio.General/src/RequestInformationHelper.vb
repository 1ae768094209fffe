' Loads one request definition from the Absences table, along with its joined XML parameter
' definition and category, and turns it into a RequestInformation whose display flags are
' normalised from the record's free fields. RequestInformationForID runs the query and maps the
' row. It then passes the XML to GetParameters, which builds the ParameterInfo list.
' ReadParameterValues fills each parameter's current value from the current HTTP request, falling
' back to its default. UserMayRead checks a loaded RequestInformation against the caller's
' security level, employee, role and project membership. ReadParameterValues uses
' HttpContext.Current, so loading a request with parameters needs an active web request.
Imports System.Web
Imports Exact.Core
Imports Exact.Data
Imports Exact.Repository

Public Module RequestInformationHelper

#Region " Private Properties "

  ''' <summary>
  ''' Module-level, so it is shared by every caller; it holds the environment passed to the most
  ''' recent RequestInformationForID call.
  ''' </summary>
  Private mEnv As Environment

#End Region

#Region " Private Enumerations "

  ''' <summary>
  ''' Currently duplicate from RequestCascadeFactory.
  ''' When XMLData format changes this enumeration is likely to be changed.
  ''' </summary>
  ''' <remarks></remarks>
  Private Enum Fields
    ''' <summary>
    ''' Each member's position is the index of a column in the select list built by
    ''' RequestInformationForID. A column added there must be inserted here at the same position, or
    ''' every later field reads the wrong value.
    ''' </summary>
    ID
    HID
    Description
    EmpID
    ProjectNumber
    FreeTextField_01
    SecurityLevel
    RequestComments
    Type
    FreeTextField_03
    FreeBoolField_02 ' nullable
    FreeBoolField_03 ' nullable
    FreeIntField_03 ' nullable
    FreeBoolField_04
    FreeTextField_04
    FreeTextField_05
    FreeIntField_05
    FreeTextField_06
    FreeTextField_07
    FreeTextField_08
    FreeBoolField_05
    ''' <summary>
    ''' Comes from the joined XMLData row, not from Absences.
    ''' </summary>
    XmlData
    FreeTextField_09
    FreeIntField_01
    FreeIntField_02
    FreeIntField_04
    FreeTextField_10
    FreeBoolField_01
    ''' <summary>
    ''' Null when FreeTextField_11 is empty or is not a valid GUID, because the query uses try_cast.
    ''' </summary>
    CategoryID
    CategoryDescription
  End Enum

#End Region

#Region " Private classes "

  ''' <summary>
  ''' Holds one column of a parameter row from the XML, keyed by its lowercased name in
  ''' GetParameters.
  ''' </summary>
  Private Class SynergyRequestXMLDataColumns
    Public Property Name As String
    Public Property Type As String
    Public Property Value As String
  End Class

#End Region

#Region " RequestInformationForID "

  ''' <summary>
  ''' Load RequestInformation based on ID. The ID can be either the ID of a SynergyRequest
  ''' or the ID of the XMLDataLine (for old or manually build requests).
  ''' </summary>
  Public Function RequestInformationForID(ByRef env As Environment,
                                          ByRef conn As EDLConnection,
                                          ByVal ID As String) As Object
    ' Not-export mode, so dynamic values in the SQL and parameter defaults are both resolved.
    Return RequestInformationForID(env:=env, conn:=conn, ID:=ID, IsForExport:=False)
  End Function

  ''' <summary>
  ''' Load RequestInformation based on ID. The ID can be either the ID of a SynergyRequest
  ''' or the ID of the XMLDataLine (for old or manually build requests).
  ''' </summary>
  Public Function RequestInformationForID(ByRef env As Environment,
                                          ByRef conn As EDLConnection,
                                          ByVal ID As String,
                                          ByVal IsForExport As Boolean) As Object

    mEnv = env
    Dim builder As New QueryBuilder(conn)

    ' The IsNull defaults here decide behaviour for unset fields. For example, a null
    ' FreeTextField_05 becomes 'N', which later means sorting is off.
    builder.Select = "a.ID, " +
      "a.HID, " +
      "a.Description, " +
      "a.EmpID, " +
      "a.ProjectNumber, " +
      "a.FreeTextField_01, " +
      "a.SecurityLevel, " +
      "a.RequestComments, " +
      "a.Type, " +
      "a.FreeTextField_03, " +
      "a.FreeBoolField_02, " +
      "a.FreeBoolField_03, " +
      "a.FreeIntField_03, " +
      "IsNull(a.FreeBoolField_04, 0), " +
      "IsNull(a.FreeTextField_04, ''), " +
      "IsNull(a.FreeTextField_05, 'N'), " +
      "a.FreeIntField_05, " +
      "a.FreeTextField_06, " +
      "a.FreeTextField_07, " +
      "a.FreeTextField_08, " +
      "IsNull(a.FreeBoolField_05, 0) as FreeBoolField_05"

    builder.AppendSelect("x.Data as XmlData")
    ' A null FreeIntField_01 defaults to 1 (column headers shown), and a null FreeTextField_10
    ' defaults to 'Y' (section title shown).
    builder.AppendSelect("a.FreeTextField_09, " +
                         "IsNull(a.FreeIntField_01, 1) as FreeIntField_01, " +
                         "IsNull(a.FreeIntField_02, 0) as FreeIntField_02, " +
                         "IsNull(a.FreeIntField_04, 0) as FreeIntField_04, " +
                         "IsNull(a.FreeTextField_10, 'Y') as FreeTextField_10, " +
                         "IsNull(a.FreeBoolField_01, 0) as FreeBoolField_01")

    ' try_cast returns NULL for text that is not a GUID, so a bad category value gives no category
    ' instead of a query error.
    builder.AppendSelect(String.Format("try_cast(a.{0} as uniqueidentifier) as CategoryID, " +
                                         "cat.Description as CategoryDescription",
                                        "FreeTextField_11"))
    builder.From = "Absences a (nolock)"
    ' Uses LineID when it is set and the record's own ID otherwise, so a request can take its
    ' parameter XML from another XMLData line.
    builder.AppendFrom(JoinType.LeftOuterJoin, "XMLData x (nolock)", "x.ID = IsNull(a.LineID, a.ID)")
    builder.AppendFrom(JoinType.LeftOuterJoin, "GarlaTorCategories cat (nolock)", String.Format("cat.ID = try_cast(a.{0} as uniqueidentifier)", "FreeTextField_11"))
    ' Placeholder 1 is bound to the ID argument passed to conn.Query below.
    builder.AppendWhereParameter("a.ID", 1)
    ' Only records of the request type named in the session setting match; -1 is used when the
    ' setting is absent.
    builder.AppendWhere("a.Type", env.Setting(Exact.Core.SettingType.Session, "AlreTorListRequestType", -1))
    builder.AppendWhere("a.Status", Exact.Data.Operators.NotIn, New Object() {1, 4, 3})

    ' OneRecord returns a single row indexed by position, which is why the Fields enum is used to
    ' read it.
    Dim row As Object = conn.Query(builder, ID, EDLQueryOptions.OneRecord, Nothing, -1)

    ' A missing record, or one whose type is negative, gives Nothing instead of a
    ' RequestInformation.
    If row Is Nothing OrElse row(Fields.Type) < 0 Then
      Return Nothing
    End If

    ' Clamps the parameter column count to 1..2, for example null→1, 0→1 and 5→2. The SQL IsNull
    ' already turns null into 0, so the clamp also covers that case.
    If row(Fields.FreeIntField_04) Is Nothing Then
      row(Fields.FreeIntField_04) = 1
    End If

    If row(Fields.FreeIntField_04) < 1 Then
      row(Fields.FreeIntField_04) = 1
    End If

    If row(Fields.FreeIntField_04) > 2 Then
      row(Fields.FreeIntField_04) = 2
    End If

    Dim inf As New RequestInformation()
    With inf
      .ID = row(Fields.ID)
      .HID = row(Fields.HID)
      .Description = row(Fields.Description)
      .EmpID = row(Fields.EmpID)
      .ProjectNr = row(Fields.ProjectNumber)
      .RoleID = row(Fields.FreeTextField_01)

      ' "-1" means no role restriction; storing Nothing makes UserMayRead skip the role check.
      If (.RoleID IsNot Nothing) AndAlso (.RoleID = "-1") Then
        .RoleID = Nothing
      End If

      .SecurityLevel = row(Fields.SecurityLevel)
      .SQLQuery = row(Fields.RequestComments)
      .ConnectionStringName = row(Fields.FreeTextField_03)

      ' Only perform dynamic values on RequestComments if non-empty
      ' AND NOT for Export:
      ' all dynamic values must be resolved outside the table loop
      ' because MeMail, MeGUI and MeClientGUI must be sourced from
      ' current user, not a user in the table!
      If Not String.IsNullOrWhiteSpace(.SQLQuery) AndAlso Not IsForExport Then
        ' DYNAMIC VALUES ON in get request model  DIV1-43134
        .SQLQuery = DynamicValues.ResolveSql(env, .SQLQuery)
      End If

      ' These bits are nullable, so null counts as false.
      If (row(Fields.FreeBoolField_02) IsNot Nothing) AndAlso (row(Fields.FreeBoolField_02)) Then
        .OpenLinkIfOneRecordResult = True
      Else
        .OpenLinkIfOneRecordResult = False
      End If

      If (row(Fields.FreeBoolField_03) IsNot Nothing) AndAlso (row(Fields.FreeBoolField_03)) Then
        .AllowPaging = True
        ' RecordsPerPage is only assigned when paging is on, and it may be null.
        .RecordsPerPage = row(Fields.FreeIntField_03)
      Else
        .AllowPaging = False
      End If

      .ShowColumnHeaders = (row(Fields.FreeIntField_01) = 1)

      .RefreshAfterPopup = (row(Fields.FreeIntField_02) = 1)

      .ParametersNumberOfColumns = row(Fields.FreeIntField_04)

      ' Only a non-blank value other than "Y" hides the section title. Blank, null (already 'Y'
      ' from the SQL) and "Y" all show it.
      If String.IsNullOrWhiteSpace(row(Fields.FreeTextField_10)) OrElse row(Fields.FreeTextField_10) = "Y" Then
        .ParametersShowSectionTitle = True
      Else
        .ParametersShowSectionTitle = False
      End If

      If row(Fields.FreeBoolField_01) IsNot Nothing Then
        ' Stored as 0/1, so the value is compared as an integer; the SQL IsNull makes null count
        ' as 0.
        .AllowBulkActions = CType(row(Fields.FreeBoolField_01), Integer) = 1
      Else
        .AllowBulkActions = False
      End If


      .ShowRecordCount = (row(Fields.FreeBoolField_04) = 1)
      If String.IsNullOrWhiteSpace(row(Fields.FreeTextField_04)) Then
        ' When no custom label is stored, the label is taken from term 4130 with an English
        ' fallback text.
        .RecordCountLabel = env.Term.String(4130, "Total number of records")
      Else
        .RecordCountLabel = row(Fields.FreeTextField_04)
      End If

      ' "JA" gives ascending and "JD" descending sorting; any other code, including the SQL
      ' default 'N', leaves sorting off. For example, "JD" with FreeIntField_05 = 3 gives sorting
      ' on, DESC, column 3. A null or zero column gives -1.
      If Not String.IsNullOrWhiteSpace(row(Fields.FreeTextField_05)) Then
        If (row(Fields.FreeTextField_05) = "JA") OrElse (row(Fields.FreeTextField_05) = "JD") Then
          .AllowSorting = True
          If row(Fields.FreeTextField_05) = "JA" Then
            .DefaultSortDirection = RequestInformation.SortDirections.ASC
          Else
            .DefaultSortDirection = RequestInformation.SortDirections.DESC
          End If
          If (row(Fields.FreeIntField_05) Is Nothing) OrElse (row(Fields.FreeIntField_05) < 1) Then
            .DefaultSortColumn = -1
          Else
            .DefaultSortColumn = CType(row(Fields.FreeIntField_05), Integer)
          End If

          ' Jumps past the reset below, which otherwise turns sorting off for every code that is
          ' not JA or JD.
          GoTo AllowSortingFound
        End If
      End If

      .AllowSorting = False
      .DefaultSortColumn = -1

AllowSortingFound:

      If String.IsNullOrWhiteSpace(row(Fields.FreeTextField_06)) Then
        .CustomPageTitle = ""
      Else
        .CustomPageTitle = CType(row(Fields.FreeTextField_06), String)
      End If

      ' AndAlso binds tighter than OrElse, so this reads as blank OR (not Y, N or C). Any unknown
      ' code is treated as "Y".
      If String.IsNullOrWhiteSpace(row(Fields.FreeTextField_07)) OrElse (row(Fields.FreeTextField_07) <> "Y") AndAlso (row(Fields.FreeTextField_07) <> "N") AndAlso (row(Fields.FreeTextField_07) <> "C") Then
        row(Fields.FreeTextField_07) = "Y"
      End If

      If row(Fields.FreeTextField_07) = "Y" Then
        .ShowNoDataFound = RequestInformation.NoDataFound.Yes
        .NoDataFoundMessage = ""
      ElseIf row(Fields.FreeTextField_07) = "N" Then
        .ShowNoDataFound = RequestInformation.NoDataFound.No
        .NoDataFoundMessage = ""
      ElseIf row(Fields.FreeTextField_07) = "C" Then
        ' A custom mode with a blank message is downgraded to No, so an empty message is never
        ' shown.
        .ShowNoDataFound = RequestInformation.NoDataFound.Custom
        .NoDataFoundMessage = CType(row(Fields.FreeTextField_08), String)
        If String.IsNullOrWhiteSpace(.NoDataFoundMessage) Then
          .ShowNoDataFound = RequestInformation.NoDataFound.No
        End If
      End If

      .ShowNoDataFoundInResultList = (row(Fields.FreeBoolField_05) <> 0)

      ' Codes other than "0", "1" or "2" keep the No default set here.
      .AskParameter = RequestInformation.AskParameters.No
      If Not String.IsNullOrWhiteSpace(row(Fields.FreeTextField_09)) Then
        If row(Fields.FreeTextField_09) = "0" Then
          .AskParameter = RequestInformation.AskParameters.No
        ElseIf row(Fields.FreeTextField_09) = "1" Then
          .AskParameter = RequestInformation.AskParameters.AboveEasyList
        ElseIf row(Fields.FreeTextField_09) = "2" Then
          .AskParameter = RequestInformation.AskParameters.Button
        End If
      End If

      .Parameters_XMLData = row(Fields.XmlData)

      If row(Fields.CategoryID) IsNot Nothing Then
        ' Converted through its string form because the query returns the try_cast value; the
        ' description comes from the left-joined category and may be null.
        .CategoryID = New Guid(row(Fields.CategoryID).ToString)
        .CategoryDescription = row(Fields.CategoryDescription)
      End If

    End With

    If Not String.IsNullOrWhiteSpace(inf.Parameters_XMLData) Then
      ' Parameters are only parsed when XML exists. In export mode defaults keep their raw text
      ' instead of being resolved.
      inf.Parameters_Info = GetParameters(inf.Parameters_XMLData)
      ReadParameterValues(env, conn, inf.Parameters_Info, ResolveDefaults:=Not IsForExport)
    End If

    Return inf
  End Function

  ''' <summary>
  ''' Returns Nothing for blank XML, and otherwise a list that holds only valid, unique-numbered
  ''' parameters plus the separators. The rows paramnumber, type, label, browsername and sql must be
  ''' present, or the dictionary indexer throws KeyNotFoundException. The mandatory, defaultvalue
  ''' and labeltermid columns are optional.
  ''' </summary>
  Private Function GetParameters(ByRef xmldata As String) As List(Of ParameterInfo)
    If String.IsNullOrWhiteSpace(xmldata) Then
      Return Nothing
    End If

    Dim params As New List(Of ParameterInfo)
    Dim tmp As ParameterInfo = Nothing
    Dim tableObject = GarlaTor.General.Serializers.Xml2Object(Of XmlData.table)(xmldata)

    For Each tableRow In tableObject.rows
      tmp = New ParameterInfo()

      Dim rowData As New Dictionary(Of String, SynergyRequestXMLDataColumns)

      Dim key As String
      For Each column In tableRow.columns
        ' Column names are matched case-insensitively by lowercasing them; when a name repeats
        ' within a row, the first occurrence wins.
        key = column.name.ToLower
        If rowData.ContainsKey(key) = False Then
          rowData.Add(key, New SynergyRequestXMLDataColumns With {
                                                                  .Name = column.name,
                                                                  .Value = column.value,
                                                                  .Type = column.type
                                                                  })
        End If
      Next

      If String.IsNullOrWhiteSpace(rowData("paramnumber").Value) _
          And String.IsNullOrWhiteSpace(rowData("type").Value) _
          And String.IsNullOrWhiteSpace(rowData("label").Value) Then
        ' Empty row (is this likely when using client GUI? I think so...)
        Continue For
      End If

      tmp.Label = rowData("label").Value
      tmp.LabelTermID = 0 ' Old parameter field has no LabelTermID
      tmp.BrowserName = rowData("browsername").Value
      tmp.SQL = rowData("sql").Value

      If rowData.ContainsKey("mandatory") Then
        ' Mandatory unless the value is exactly "0"; rows without this column count as mandatory.
        tmp.Mandatory = (rowData("mandatory").Value <> "0")
      Else
        tmp.Mandatory = True
      End If

      If rowData.ContainsKey("defaultvalue") Then
        tmp.DefaultValue = rowData("defaultvalue").Value
      Else
        tmp.DefaultValue = ""
      End If

      Dim termId As Integer
      ' Overrides the 0 set above only for a non-negative integer; text or a negative number keeps
      ' 0.
      If rowData.ContainsKey("labeltermid") _
          AndAlso Integer.TryParse(rowData("labeltermid").Value, termId) _
          AndAlso termId >= 0 Then
        tmp.LabelTermID = termId
      End If

      Dim paramNumber As Integer
      Dim paramType As ParameterInfo.ParamTypes

      ' A blank number makes the row a separator with number 0, whatever its type column says.
      If String.IsNullOrWhiteSpace(rowData("paramnumber").Value) Then
        tmp.ParamNumber = 0
        tmp.ParamType = ParameterInfo.ParamTypes.Seperator
      Else
        ' Both the number and the type must be valid. For example, number "3" with type "10" drops
        ' the whole row.
        If MakeValidParamNumber(rowData("paramnumber").Value, paramNumber) _
            AndAlso MakeValidParamType(rowData("type").Value, paramType) Then
          tmp.ParamNumber = paramNumber
          tmp.ParamType = paramType
        Else
          ' Skip paramrows where paramtype is wrong (ex: 10, ... )
          Continue For
        End If
      End If

      ' Only separators produced from a blank number survive; a numbered row typed as separator is
      ' dropped.
      If (tmp.ParamNumber > 0) AndAlso (tmp.ParamType = ParameterInfo.ParamTypes.Seperator) Then
        ' Skip separator rows. Must have type = seperator and number higher than zero (unique id)
        Continue For
      End If

      ' Choice-style parameters get their options from SQL, so they are useless without it and are
      ' dropped.
      If (tmp.ParamType = ParameterInfo.ParamTypes.ComboBox _
          OrElse tmp.ParamType = ParameterInfo.ParamTypes.CheckboxFieldHorizontal _
          OrElse tmp.ParamType = ParameterInfo.ParamTypes.CheckboxFieldVertical _
          OrElse tmp.ParamType = ParameterInfo.ParamTypes.RadioButtonHorizontal _
          OrElse tmp.ParamType = ParameterInfo.ParamTypes.RadioButtonVertical) _
          AndAlso String.IsNullOrWhiteSpace(tmp.SQL) Then
        ' Skip Combobox and Checkbox row without SQL
        Continue For
      End If

      ' Parameter OK, add to list
      ' Duplicate number? Only add first parameter with this number
      If tmp.ParamType <> ParameterInfo.ParamTypes.Seperator Then
        ' The first parameter with a given number wins. Separators all carry number 0, so they are
        ' excluded from this check.
        If params.Exists(Function(y) y.ParamNumber = tmp.ParamNumber) Then
          Continue For
        End If
      End If

      params.Add(tmp)
    Next

    Return params
  End Function

  ''' <summary>
  ''' Sets CurrentValue on each parameter in place and leaves separators untouched.
  ''' </summary>
  Private Sub ReadParameterValues(ByRef env As Environment, ByRef conn As EDLConnection, ByRef params As List(Of ParameterInfo), ByVal ResolveDefaults As Boolean)
    If params Is Nothing OrElse params.Count = 0 Then
      Return ' Geen parameters om te beantwoorden
    End If

    ' Read from QueryString or PostData
    Dim readPostData As Boolean = (HttpContext.Current.Request.HttpMethod.ToUpper = "POST")

    ' For each param try to read invoked value
    For Each p In params
      If p.ParamType = ParameterInfo.ParamTypes.Seperator Then
        Continue For
      End If

      Dim key As String
      Dim value As String

      ' For parameter 3, a POST reads form field "param3", and any other method reads query string
      ' key "P3".
      If readPostData Then
        key = String.Format("param{0}", p.ParamNumber)
        value = HttpContext.Current.Request.Form.Item(key)
      Else
        key = String.Format("P{0}", p.ParamNumber)
        value = HttpContext.Current.Request.QueryString.Item(key)
      End If

      ' Only a key that is absent falls back to the default; a key that is present but empty does
      ' not. With ResolveDefaults the default is passed through dynamic value resolution, with a
      ' date flag for date fields.
      If value Is Nothing Then
        If ResolveDefaults Then
          value = DynamicValues.ResolveValue(env, conn, p.DefaultValue, (p.ParamType = ParameterInfo.ParamTypes.DateField))
        Else
          value = p.DefaultValue
        End If
      End If

      ' Blank values become Nothing, so a submitted empty field clears the parameter.
      If String.IsNullOrWhiteSpace(value) Then
        value = Nothing
      End If

      ' A type value of 0 stores the raw string.
      If p.ParamType = 0 Then
        p.CurrentValue = value

      ElseIf p.ParamType = ParameterInfo.ParamTypes.ComboBox Then
        p.CurrentValue = value

      ElseIf p.ParamType = ParameterInfo.ParamTypes.DateField Then
        ' A blank date or number leaves CurrentValue unchanged instead of storing Nothing;
        ' non-blank text is parsed through the environment.
        If Not String.IsNullOrWhiteSpace(value) Then
          p.CurrentValue = env.ParseDateTime(value)
        End If

      ElseIf (p.ParamType = ParameterInfo.ParamTypes.AmountField) _
        OrElse (p.ParamType = ParameterInfo.ParamTypes.IntegerField) Then
        If Not String.IsNullOrWhiteSpace(value) Then
          p.CurrentValue = env.ParseNumber(value)
        End If

      ElseIf (p.ParamType = ParameterInfo.ParamTypes.CheckboxFieldHorizontal) _
        OrElse (p.ParamType = ParameterInfo.ParamTypes.CheckboxFieldVertical) Then
        p.CurrentValue = value

      ElseIf (p.ParamType = ParameterInfo.ParamTypes.RadioButtonHorizontal) _
        OrElse (p.ParamType = ParameterInfo.ParamTypes.RadioButtonVertical) Then
        p.CurrentValue = value

      ElseIf p.ParamType = ParameterInfo.ParamTypes.Text Then
        p.CurrentValue = value

      Else
        ' Any type not handled above throws, even one that MakeValidParamType accepted in its
        ' -1..9 range.
        Throw New NotImplementedException("paramtype not implemented: " + p.ParamType.ToString)
      End If
    Next
  End Sub

  ''' <summary>
  ''' On failure clean is -1. Only positive integers pass: "0" and "-2" fail, and "2.5" passes
  ''' IsNumeric but fails TryParse.
  ''' </summary>
  Private Function MakeValidParamNumber(ByVal dirty As String, ByRef clean As Integer) As Boolean
    clean = -1
    If String.IsNullOrWhiteSpace(dirty) OrElse Not IsNumeric(dirty) Then
      Return False
    End If

    Dim cln As Integer
    If Integer.TryParse(dirty, cln) AndAlso cln > 0 Then
      clean = cln
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Accepts the integers -1 through 9 inclusive and casts them to the enum; on failure clean stays
  ''' Seperator.
  ''' </summary>
  Private Function MakeValidParamType(ByVal dirty As String, ByRef clean As ParameterInfo.ParamTypes) As Boolean
    clean = ParameterInfo.ParamTypes.Seperator
    If String.IsNullOrWhiteSpace(dirty) OrElse Not IsNumeric(dirty) Then
      Return False
    End If

    Dim cln As Integer
    If Integer.TryParse(dirty, cln) AndAlso cln >= -1 AndAlso cln <= 9 Then
      clean = CType(cln, ParameterInfo.ParamTypes)
      Return True
    Else
      Return False
    End If
  End Function

#End Region

#Region " UserMayRead "

  ''' <summary>
  ''' The other UserMayRead needs LineID, this one just needs the XMLDataLine. Less restricted.
  ''' </summary>
  Public Function UserMayRead(ByRef env As Environment, ByRef conn As EDLConnection, ByRef requestInfo As RequestInformation) As Boolean
    ' The rules are checked in order and the first one that fails denies access; Nothing is always
    ' denied.
    If requestInfo Is Nothing Then
      Return False

      ' Security level
    ElseIf requestInfo.SecurityLevel > env.SecurityLevel Then
      Return False

      ' Employee check
    ElseIf requestInfo.EmpID <> 0 AndAlso requestInfo.EmpID <> env.ResourceID Then
      Return False

      ' Check role
    ElseIf requestInfo.RoleID IsNot Nothing AndAlso Not env.IsUserInRole(requestInfo.RoleID, "", "", 3) Then
      Return False

      ' Project check
    ElseIf requestInfo.ProjectNr IsNot Nothing Then
      Dim builder As New QueryBuilder(conn)
      builder.Select = "IDMember"
      builder.From = "PrMember"
      builder.AppendWhereParameter("ProjectNr", 1)
      builder.AppendWhereParameter("res_id", 2)

      Dim row As Object = conn.Query(builder, New Object() {requestInfo.ProjectNr, env.ResourceID}, EDLQueryOptions.Scalar, Nothing, -1)
      If row Is Nothing Then
        Return False
      End If

    End If

    ' Reached only when no earlier rule denied access.
    Return True
  End Function

#End Region

End Module
