''' <summary>
''' Builds a menu page that lists definitions by group, with each entry linking to the generation
''' page. Page_Load first checks page access and then word-merge access. It next shows a
''' confirmation message when the DefinitionID control holds a value, and finally builds the menu.
''' Any exception during these last steps skips the steps after it and is reported through errmsg.
''' The message looks up the definition's human ID and title, and the menu is built from
''' DefinitionGroupQueries results. Each group becomes a separator followed by one menu item per
''' definition.
''' </summary>
Public Class RalnoNoMenu
  Inherits Exact.Web.UI.Page.Base

  ''' <summary>
  ''' Target page for every menu item link that GetRunURL builds.
  ''' </summary>
  Private Const PAGE_RUN As String = "RalnoNoGenerate.aspx"

  Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
    MyBase.MultiBrowserSupport = True
    AppUserLicenseType = Exact.Common.UserLicenseType.FullUser
    AppSecurityLevel = Exact.Core.SecurityLevels.View
  End Sub

  Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    If (Not General.Security.HasPageAccess(env)) Then
      AccessDenied()
    End If

    Try
      RalnoNo.General.Security.HasWordMergeAccess(env, errmsg)

      ShowCreatedMessage()
      InitLists()
    Catch ex As Exception
      errmsg.Errors.Add(ex.Message)
    End Try
  End Sub

  Private Sub ShowCreatedMessage()

    ' The lookup and message run only when the page's DefinitionID control carries a value.
    If DefinitionID.Value IsNot Nothing Then
      Dim QB As New Exact.Data.QueryBuilder(conn)
      QB.AppendSelect("HID, Title")
      QB.AppendFrom("RalnoNoDefs")
      QB.AppendWhere("ID", DefinitionID.Value)

      Dim Data As Object = conn.Query(QB)

      If Data IsNot Nothing Then
        ' Data(0, 0) and Data(0, 1) follow the select order HID, Title of the first row.
        Dim Message As String = term.String(421286, "Document(s) generated") _
                              & "  (" & Exact.Core.Tools.FormatHumanID(CStr(Data(0, 0))) & " - " & Data(0, 1) & ")"

        errmsg.Errors.Add(Message)
        ' Switches errmsg to Messages mode so the added text is shown as a message.
        errmsg.Mode = Exact.Web.UI.Controls.BCErrorMessages.BCErrorMessagesMode.Messages
      End If
    End If

  End Sub

  Private Sub CreateMenu(ID As String, Description As String, DescTermID As Integer, Link As String)
    Dim MI As New Exact.Web.UI.Controls.MenuItem()
    ' The "mi" prefix keeps item IDs apart from separator IDs: separator "Group2" has items
    ' "miGroup21", "miGroup22".
    MI.ID = "mi" & ID
    MI.Caption = Description
    MI.CaptionID = DescTermID

    MI.HRef = Link

    MenuPage.Controls.Add(MI)
  End Sub

  Private Sub CreateSeparator(ID As String, Description As String, DescTermID As Integer)
    Dim S As New Exact.Web.UI.Controls.MenuSeparator()
    S.ID = ID
    S.Caption = Description
    S.CaptionID = DescTermID

    MenuPage.Controls.Add(S)
  End Sub

  Private Sub InitLists()
    Dim defGroupQueries As General.Queries.DefinitionGroupQueries = New General.Queries.DefinitionGroupQueries(env)
    Dim groups = defGroupQueries.GetGroups(New General.Queries.DefinitionGroupQueries.GetGroupsCommand() With {
      .IncludeDefinitions = True,
      .IncludeDefinitions_Released = True,
      .IncludeNoGroup = True
    })
    ' With no groups, the menu is left empty.
    If groups Is Nothing OrElse groups.Count = 0 Then
      Return
    End If
    Dim groupCounter = 0
    For Each group In groups
      ' Empty groups are skipped before groupCounter advances, so separator IDs stay consecutive.
      If group.Definitions Is Nothing OrElse group.Definitions.Count = 0 Then
        Continue For
      End If
      groupCounter += 1
      Dim groupID = $"Group{groupCounter}"
      Dim groupTitle = group.Title
      Dim groupTitleTermID = group.TitleTermID
      CreateSeparator(groupID, groupTitle, groupTitleTermID)
      Dim definitionCounter = 0
      For Each definition In group.Definitions
        definitionCounter += 1
        ' Each item's ID is its group ID plus a per-group index, and its caption is the definition
        ' title.
        CreateMenu(groupID & definitionCounter, definition.Title, 0, GetRunURL(definition.ID))

      Next
    Next
  End Sub


  ''' <summary>
  ''' Points to PAGE_RUN with the definition's GUID and Source=1 added as URL parameters.
  ''' </summary>
  Private Function GetRunURL(ID As System.Guid) As String

    Dim url As New Exact.Core.UrlCreator(env) With {.Ref = PAGE_RUN}
    url.Add("DefinitionID", ID)
    url.Add("Source", 1)
    Return url.ToString

  End Function

End Class
