' Fills Exact combo boxes with pickers for pages, business-component properties and categories.
' Page and property captions are resolved through the environment's term service before they are
' shown. LoadBusinessComponentProperties looks up the page's business component, queries its
' properties and returns a dictionary of named groups. LoadBusinessComponentPropertiesIntoDropDown
' turns that dictionary into a disabled header item per group, followed by one selectable item per
' entry. LoadPropertiesCommand carries the environment, combo box, page ID and flags that choose
' which optional groups are built.
Imports Exact.Web.UI.Controls
Imports QuavaVan.General.Queries
Imports Exact.Core
Imports Exact.Data
Imports Exact.Repository
Imports QuavaVan.General.Models

Public Module UIHelpers

    ''' <summary>
    ''' The Show flags decide which optional groups LoadBusinessComponentProperties appends;
    ''' ShowModeProps defaults to False, but the drop-down loader sets it to True on the caller's
    ''' object.
    ''' </summary>
    Public Class LoadPropertiesCommand
        Public Property env As Environment
        Public Property cmb As ComboBox
        Public Property PageID As Guid
        Public Property ShowChangedProperties As Boolean
        Public Property ShowPreviousValueProperties As Boolean
        Public Property ShowSessionID As Boolean
        Public Property ShowModeProps As Boolean = False
    End Class

    ''' <summary>
    ''' A Nothing termText is turned into an empty string, so the item's Caption is never Nothing;
    ''' the other arguments pass through unchanged.
    ''' </summary>
    Function AddListItem(val As String, termID As Integer, termText As String, termSuffixID As Integer, termTextSuffix As String, listItemStyle As ListItemStyles) As ListItem

        If termText Is Nothing Then termText = ""

        Dim li As New ListItem With {.Value = val, .Caption = termText, .CaptionID = termID, .CaptionSuffix = termTextSuffix, .CaptionSuffixID = termSuffixID, .ListItemStyle = listItemStyle}
        Return li
    End Function

    ''' <summary>
    ''' pages is ByRef and reassigned to the filtered, sorted list, and each page's Caption and
    ''' CaptionID are overwritten in place.
    ''' </summary>
    Public Sub LoadSupportedPages(ByRef env As Environment, ByRef cmb As ComboBox, ByRef pages As List(Of PageInfo))

        ' Clearing before the empty check means a Nothing or empty list leaves the combo empty
        ' rather than showing stale items.
        cmb.ListItems.Clear()
        Dim li As ListItem

        If pages Is Nothing OrElse pages.Count = 0 Then Return

        For Each p In pages
            ' A blank caption is resolved from the term ID alone; otherwise ConstructTerm merges
            ' the caption and its suffix into one string.
            If String.IsNullOrWhiteSpace(p.Caption) Then
                p.Caption = env.Term.String(p.CaptionID, p.Caption)
            Else
                Dim caption As String = p.Caption
                p.Caption = env.Term.ConstructTerm(p.CaptionID, caption, p.CaptionSuffixID, p.CaptionSuffix)
            End If
            p.CaptionID = 0 'Reset to 0 since we have replaced with a single global term 
        Next

        ' Sorting on caption, then IsMaintScreen, puts an ordinary page ahead of a maintenance
        ' page with the same caption, e.g. "Orders" before "Orders" with the Edit suffix.
        pages = (From p In pages Where p.IsHidden = False Order By p.Caption, CInt(IIf(p.IsMaintScreen, 1, 0)) Select p).ToList()

        For Each p In pages
            If p.IsMaintScreen Then
                ' The item value is the page GUID in braced "B" form; maintenance screens get an
                ' "Edit" suffix term.
                li = AddListItem(p.ID.ToString("B"), p.CaptionID, p.Caption, 25319, "Edit", ListItemStyles.Standard)
            Else
                li = AddListItem(p.ID.ToString("B"), p.CaptionID, p.Caption, 0, "", ListItemStyles.Standard)
            End If

            cmb.ListItems.Add(li)
        Next


    End Sub

    ''' <summary>
    ''' Each group key becomes a disabled item with value "0"; each entry becomes an item whose
    ''' value and caption are the key, with the display text as suffix.
    ''' </summary>
    Public Sub LoadBusinessComponentPropertiesIntoDropDown(ByRef cmd As LoadPropertiesCommand)
        cmd.cmb.ListItems.Clear()
        cmd.ShowModeProps = True
        Dim list As Dictionary(Of String, Dictionary(Of String, String)) = LoadBusinessComponentProperties(cmd)


        If list Is Nothing OrElse list.Count = 0 Then Return

        For Each group In list
            cmd.cmb.ListItems.Add(AddListItem("0", 0, group.Key, 0, "", ListItemStyles.Disabled))

            For Each Item In group.Value
                cmd.cmb.ListItems.Add(AddListItem(Item.Key, 0, Item.Key, 0, Item.Value, ListItemStyles.Standard))
            Next
        Next
    End Sub

    Public Function LoadBusinessComponentProperties(ByRef cmd As LoadPropertiesCommand) As Dictionary(Of String, Dictionary(Of String, String))
        ' Both scalar lookups use the same page ID; bc becomes the component-name parameter below,
        ' and isMaintScreen gates the Mode group.
        Dim bc As String = cmd.env.Connection.QueryUnsecure("select BusinessComponent from QuavaVanPages where ID = @P1", cmd.PageID)
        Dim isMaintScreen = cmd.env.Connection.QueryUnsecure("select IsMaintScreen from QuavaVanPages where ID = @P1", cmd.PageID)

        ' With no business component the result is Nothing, so the drop-down stays empty.
        If String.IsNullOrWhiteSpace(bc) Then Return Nothing

        Dim qb As New Exact.Data.QueryBuilder(cmd.env.Connection)
        With qb
            .Select = "p.PropName, p.Caption, p.CaptionTermId, p.CaptionSuffix, p.CaptionSuffixTermID"
            .From = "EbcComponents c"
            .AppendFrom(JoinType.Inner, "EbcProps p", "p.CompId = c.CompId")
            .AppendFrom(JoinType.Inner, "EbcPropTypes pt", "pt.PropTypeId = p.PropTypeId")
            .AppendFrom(JoinType.Inner, "EbcBasicTypes t", "t.BasicTypeId = pt.BasicTypeId")
            .AppendWhereParameter("c.ComponentName")
            .AppendWhere("c.ComponentTypeId", 0)
            .AppendWhere("t.BasicTypeId", Exact.Data.Operators.In, {ERBasicType.conBinary, ERBasicType.conBoolean, ERBasicType.conString})
            .OrderBy = "p.PropName"
        End With

        ' bc fills the c.ComponentName parameter; only component type 0 and binary, boolean or
        ' string properties are returned, ordered by name.
        Dim rows = cmd.env.Connection.Query(qb, bc)
        If rows Is Nothing Then Return Nothing

        Dim result As New Dictionary(Of String, Dictionary(Of String, String))

        Dim groupName As String = cmd.env.Term.String(19786, "Properties")
        result.Add(groupName, New Dictionary(Of String, String))
        ' rows is two-dimensional, and its columns follow the Select order: name, caption, caption
        ' term, suffix, suffix term.
        For i = 0 To UBound(rows)
            Dim propname As String = rows(i, 0)
            Dim caption As String = rows(i, 1)
            Dim captionTermID As Integer? = rows(i, 2)
            Dim captionSuffix As String = rows(i, 3)
            Dim captionSuffixTermID As Integer? = rows(i, 4)

            ' Null term IDs become 0, so the term calls always receive an integer.
            If captionTermID Is Nothing Then captionTermID = 0
            If captionSuffixTermID Is Nothing Then captionSuffixTermID = 0

            Dim propCaption As String = ""
            ' A blank caption leaves propCaption empty, and the property is still added under its
            ' name.
            If Not String.IsNullOrWhiteSpace(caption) Then
                If Not String.IsNullOrWhiteSpace(captionSuffix) Then
                    propCaption &= cmd.env.Term.ConstructTerm(captionTermID, caption, captionSuffixTermID, captionSuffix)
                Else
                    propCaption &= cmd.env.Term.String(captionTermID, caption)
                End If
            End If
            result(groupName).Add(propname, propCaption)
        Next

        'Append properties selecting which properties have changed
        If cmd.ShowChangedProperties Then
            groupName = cmd.env.Term.String(5806, "Changed")
            result.Add(groupName, New Dictionary(Of String, String))

            qb = New Exact.Data.QueryBuilder(cmd.env.Connection)
            qb.Select = "PropName"
            qb.From = "QuavaVanPropertiesChanged"
            qb.AppendWhereParameter("BusinessComponent")
            qb.OrderBy = "PropName"
            Dim changeRows = cmd.env.Connection.Query(qb, bc, EDLQueryOptions.UseGlobalTerms)
            If changeRows IsNot Nothing Then
                For i = 0 To UBound(changeRows)
                    ' The key is a filter expression and the display is the bare name, e.g. Amount
                    ' gives key "_Amount_Changed = 1" and display "Amount".
                    result(groupName).Add(PropertyToChangedDisplay(changeRows(i)) & " = 1", changeRows(i))
                Next
            End If
        End If

        'Append properties for previous values
        If cmd.ShowPreviousValueProperties Then
            groupName = cmd.env.Term.String(286548, "Previous values")
            result.Add(groupName, New Dictionary(Of String, String))

            qb = New Exact.Data.QueryBuilder(cmd.env.Connection)
            qb.Select = "PropName"
            qb.From = "QuavaVanPreviousValues"
            qb.AppendWhereParameter("BusinessComponent")
            qb.OrderBy = "PropName"
            Dim changeRows = cmd.env.Connection.Query(qb, bc, EDLQueryOptions.UseGlobalTerms)
            If changeRows IsNot Nothing Then
                For i = 0 To UBound(changeRows)
                    ' For Amount the key is "Prev_Amount" and the display is "Amount".
                    result(groupName).Add(PropertyToPreviousValueDisplay(changeRows(i)), changeRows(i))
                Next
            End If
        End If


        'Append properties for mode
        If isMaintScreen AndAlso cmd.ShowModeProps Then
            groupName = cmd.env.Term.String(6250, "Mode")
            result.Add(groupName, New Dictionary(Of String, String))
            Dim AddText As String = $"_Action ({cmd.env.Term.String(1355, "New")})"
            Dim EditText As String = $"_Action ({cmd.env.Term.String(25319, "Edit")})"
            result(groupName).Add($"_Action = 0", AddText)
            result(groupName).Add($"_Action = 1", EditText)
        End If

        'Append properties for fixed values
        groupName = cmd.env.Term.String(40413, "Fixed Value")
        result.Add(groupName, New Dictionary(Of String, String))

        Dim defText As String = ""
        defText = "_CurrentUser ("
        defText &= cmd.env.Term.String(37659, "Current user (ID)")
        defText &= ")"
        result(groupName).Add("_CurrentUser", defText)

        ' _SessionID is offered only when ShowSessionID is set; _CurrentUser is always present.
        If cmd.ShowSessionID Then
            result(groupName).Add("_SessionID", cmd.env.Term.ConstructTerm(0, "Easy Verify", 333, "-Session"))
        End If


        Return result

    End Function

    Public Sub LoadCategoriesIntoDropDown(ByRef env As Environment, ByRef cmb As ComboBox)

        cmb.ListItems.Clear()

        Dim cats = (New CategoriesQueries(env)).GetAllCategories
        If cats Is Nothing OrElse cats.Count = 0 Then Return

        For Each c In cats
            ' Each category's value is its braced GUID and its caption is the description.
            cmb.ListItems.Add(New ListItem(c.ID.ToString("B"), c.Description))
        Next

    End Sub

    Public Function PropertyToChangedDisplay(propname As String) As String
        ' Builds the synthetic name used in the Changed group's keys, e.g. Amount gives
        ' "_Amount_Changed".
        Return $"_{propname}_Changed"
    End Function

    Public Function PropertyToPreviousValueDisplay(propname As String) As String
        Return $"Prev_{propname}"
    End Function

End Module
