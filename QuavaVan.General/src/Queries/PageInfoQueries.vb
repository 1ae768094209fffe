' Reads page configuration rows from the QuavaVanPages table and maps them onto PageInfo objects.
' Each public method builds a QueryBuilder with the same fifteen-column select list, optionally
' adds conditions, runs it on the shared connection, and copies the columns into PageInfo by
' position. The lookups by page name and by component return one record or Nothing, while
' GetAllPageInfo returns a list of every row. Column positions come from the PageInfoFields enum,
' so the select list and the enum must stay aligned.
Imports Exact.Data
Imports QuavaVan.General.Models

Namespace Queries
''' <summary>
''' Retrieves page infomation.
''' </summary>
Public Class PageInfoQueries

  ''' <summary>
  ''' Each value is the zero-based position of a column in the select lists below, from ID at 0 to
  ''' IsHidden at 14; inserting a column means updating the enum and all three select strings at the
  ''' same position.
  ''' </summary>
  Private Enum PageInfoFields
    ID = 0
    TableName
    KeyColumn
    KeyInputField
    BusinessComponent
    BCDataSource
    BCErrorMessages
    CardID
    Caption
    CaptionID
    CaptionSuffix
    CaptionSuffixID
    ASPXPage
    IsMaintScreen
    IsHidden
  End Enum

  Private ReadOnly env As Exact.Core.Environment

  Private ReadOnly conn As EDLConnection

  ''' <summary>
  ''' The connection is taken from the environment once here, and every query in this class runs on
  ''' it.
  ''' </summary>
  Public Sub New(ByRef env As Exact.Core.Environment)
    Me.env = env
    conn = env.Connection
  End Sub


  ''' <summary>
  ''' Select page configuration by ASPX page name.
  ''' </summary>
  Public Function GetPageInfoByAppName(ByVal AppName As String) As PageInfo
    Dim getInfo As PageInfo = Nothing

    Dim qb As New QueryBuilder(conn)
    With qb
      ' CaptionSuffixID is wrapped in IsNull so that a null suffix arrives as 0 and the later CInt
      ' conversion gets a number.
      .Select = "ID, TableName, KeyColumn, KeyInputField, BusinessComponent, BCDataSource, BCErrorMessages" _
              & ", CardID" _
              & ", Caption, CaptionID, CaptionSuffix, IsNull(CaptionSuffixID, 0)" _
              & ", ASPXPage" _
              & ", IsMaintScreen, IsHidden"

      .From = "QuavaVanPages"
      ' The value for this condition is AppName, passed to conn.Query below.
      .AppendWhereParameter("ASPXPage", 1)
    End With
    ' SingleRecord yields a row indexed by field position only, unlike the two-dimensional result
    ' in GetAllPageInfo; when Query gives Nothing, the method returns Nothing.
    Dim records = conn.Query(qb, AppName, EDLQueryOptions.SingleRecord, Nothing, -1)
    If records Is Nothing Then
      getInfo = Nothing
    Else
      getInfo = New PageInfo
      With getInfo
        ' Vullen
        .ID = Guid.Parse(records(PageInfoFields.ID).ToString())
        .BusinessComponent = CStr(records(PageInfoFields.BusinessComponent))
        .KeyColumn = CStr(records(PageInfoFields.KeyColumn))
        .KeyInputField = CStr(records(PageInfoFields.KeyInputField))
        .TableName = CStr(records(PageInfoFields.TableName))
        .CardID = CStr(records(PageInfoFields.CardID))
        .BCDataSource = CStr(records(PageInfoFields.BCDataSource))
        .BCErrorMessages = CStr(records(PageInfoFields.BCErrorMessages))
        .Caption = CStr(records(PageInfoFields.Caption))
        .CaptionID = CInt(records(PageInfoFields.CaptionID))
        .CaptionSuffix = CStr(records(PageInfoFields.CaptionSuffix))
        .CaptionSuffixID = CInt(records(PageInfoFields.CaptionSuffixID))
        .ASPXPage = CStr(records(PageInfoFields.ASPXPage))
        ' Any nonzero flag value maps to True, so both 1 and -1 become True.
        .IsMaintScreen = records(PageInfoFields.IsMaintScreen) <> 0
        .IsHidden = records(PageInfoFields.IsHidden) <> 0
      End With
    End If

    Return getInfo
  End Function

  ''' <summary>
  ''' Select page configuration by business component.
  ''' </summary>
  Public Function GetPageInfoByBusinessComponent(ByVal ComponentName As String, ByVal IsPersons As TriState) As PageInfo
    Dim getInfo As PageInfo = Nothing

    Dim qb As New QueryBuilder(conn)
    With qb
      .Select = "ID, TableName, KeyColumn, KeyInputField, BusinessComponent, BCDataSource, BCErrorMessages" _
              & ", CardID" _
              & ", Caption, CaptionID, CaptionSuffix, IsNull(CaptionSuffixID, 0)" _
              & ", ASPXPage" _
              & ", IsMaintScreen, IsHidden"

      .From = "QuavaVanPages"
      .AppendWhereParameter("BusinessComponent", 1)
      ' Alongside the parameterized component name, a fixed condition on IsMaintScreen is added.
      .AppendWhere("IsMaintScreen", 1)

      ' IsPersons picks the page set: True keeps only the two person-account pages, False only the
      ' two account pages, and UseDefault adds no ASPXPage filter, so any matching page can be
      ' returned.
      If IsPersons = TriState.True Then
        .AppendWhereUnsecure("ASPXPage in ('CRMPersonAccountCard.aspx', 'CRMPersonAccountMaint.aspx')")
      ElseIf IsPersons = TriState.False Then
        .AppendWhereUnsecure("ASPXPage in ('CRMAccountCard.aspx', 'CRMAccountMaint.aspx')")
      End If
    End With
    ' ComponentName supplies the value for the BusinessComponent condition; only one record is
    ' read even if several rows match.
    Dim records = conn.Query(qb, ComponentName, EDLQueryOptions.SingleRecord, Nothing, -1)
    If records Is Nothing Then
      getInfo = Nothing
    Else
      getInfo = New PageInfo
      With getInfo
        ' Vullen
        .ID = Guid.Parse(records(PageInfoFields.ID).ToString())
        .BusinessComponent = CStr(records(PageInfoFields.BusinessComponent))
        .KeyColumn = CStr(records(PageInfoFields.KeyColumn))
        .KeyInputField = CStr(records(PageInfoFields.KeyInputField))
        .TableName = CStr(records(PageInfoFields.TableName))
        .CardID = CStr(records(PageInfoFields.CardID))
        .BCDataSource = CStr(records(PageInfoFields.BCDataSource))
        .BCErrorMessages = CStr(records(PageInfoFields.BCErrorMessages))
        .Caption = CStr(records(PageInfoFields.Caption))
        .CaptionID = CInt(records(PageInfoFields.CaptionID))
        .CaptionSuffix = CStr(records(PageInfoFields.CaptionSuffix))
        .CaptionSuffixID = CInt(records(PageInfoFields.CaptionSuffixID))
        .ASPXPage = CStr(records(PageInfoFields.ASPXPage))
        .IsMaintScreen = records(PageInfoFields.IsMaintScreen) <> 0
        .IsHidden = records(PageInfoFields.IsHidden) <> 0
      End With
    End If

    Return getInfo
  End Function

  ''' <summary>
  ''' Get all AlreTor pageinfo objects.
  ''' </summary>
  Public Function GetAllPageInfo() As List(Of PageInfo)
    Dim getInfo As List(Of PageInfo) = Nothing

    Dim qb As New QueryBuilder(conn)
    With qb
      .Select = "ID, TableName, KeyColumn, KeyInputField, BusinessComponent, BCDataSource, BCErrorMessages" _
              & ", CardID" _
              & ", Caption, CaptionID, CaptionSuffix, IsNull(CaptionSuffixID, 0)" _
              & ", ASPXPage" _
              & ", IsMaintScreen, IsHidden"

      .From = "QuavaVanPages"
    End With
    ' With no conditions and no parameters, every row is fetched, and the result is indexed as
    ' (row, field).
    Dim records = conn.Query(qb, Nothing, EDLQueryOptions.None, Nothing, -1)   ' object-Array() {}
    If records Is Nothing Then
      getInfo = Nothing
    Else
      getInfo = New List(Of PageInfo)
      ' Loopen naar het aantal records
      For i As Integer = 0 To UBound(records)
        Dim info = New PageInfo
        With info
          ' Vullen
          .ID = Guid.Parse(records(i, PageInfoFields.ID).ToString())
          .BusinessComponent = CStr(records(i, PageInfoFields.BusinessComponent))
          .KeyColumn = CStr(records(i, PageInfoFields.KeyColumn))
          .KeyInputField = CStr(records(i, PageInfoFields.KeyInputField))
          .TableName = CStr(records(i, PageInfoFields.TableName))
          .CardID = CStr(records(i, PageInfoFields.CardID))
          .BCDataSource = CStr(records(i, PageInfoFields.BCDataSource))
          .BCErrorMessages = CStr(records(i, PageInfoFields.BCErrorMessages))
          .Caption = CStr(records(i, PageInfoFields.Caption))
          .CaptionID = CInt(records(i, PageInfoFields.CaptionID))
          .CaptionSuffix = CStr(records(i, PageInfoFields.CaptionSuffix))
          .CaptionSuffixID = CInt(records(i, PageInfoFields.CaptionSuffixID))
          .ASPXPage = CStr(records(i, PageInfoFields.ASPXPage))
          .IsMaintScreen = records(i, PageInfoFields.IsMaintScreen) <> 0
          .IsHidden = records(i, PageInfoFields.IsHidden) <> 0
        End With
        getInfo.Add(info)
      Next
    End If

    Return getInfo
  End Function

End Class
End Namespace
