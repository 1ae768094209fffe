Imports Xunit

''' <summary>The rules that the verification engine and its work tables rest on, unlicensed (demo mode).</summary>
Public Class QuavaVanRulesTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so the constructor resets the database and opens
    ''' a new session before every fact.
    ''' </summary>
    Private ReadOnly web As HostSession

    Public Sub New()
        HostSession.FreshDatabase()
        web = New HostSession()
    End Sub

    <Fact>
    Public Sub ACriteriaComparesThePreviousValueOfAChangedProp()
        ' Traced over three saves: a new request with Draft shows nothing. Renaming it to Final
        ' meets both terms, filling @Prev_Description with Draft and @Description with Final.
        ' Saving Draft again fails the criteria, because the description either comes back from
        ' Final or has not changed.
        NewRule(web, "Description", "Renamed", "Criteria", "@_Description_Changed = 1 and @Prev_Description = 'Draft'", "Message", "Was @Prev_Description, now @Description")
        SaveRequest(web, "Draft")
        Assert.Empty(web.Messages())
        ' Query returns the first column of each row, and Single also asserts that exactly one
        ' request was stored.
        Dim id = Query("select ID from Absences").Single()
        SaveRequest(web, "Final", id)
        Assert.Equal({"Easy Verify Demo Mode - Was Draft, now Final"}, web.Messages())
        SaveRequest(web, "Draft", id)
        Assert.Empty(web.Messages())
        Assert.Equal({"Draft"}, Query("select Description from Absences").Cast(Of String))
    End Sub

    <Fact>
    Public Sub ACriteriaThatFailsCountsAsMetAndTellsTheAdministrator()
        ' The criteria ends after its operator, so executing it fails. The rule is then treated as
        ' met and, as an error message by NewRule's defaults, keeps the request out of the table.
        NewRule(web, "Description", "Broken", "Criteria", "@Description =", "Message", "Checked")
        SaveRequest(web, "Trip")
        ' One error: the rule's message and, for the administrator, the criteria's error, a line each.
        Assert.Matches("<div>Easy Verify Demo Mode - Checked\s+Easy Verify: Error executing validation criteria for validation Broken: ", web.Html)
        Assert.Null(Query("select ID from Absences"))
    End Sub

    <Fact>
    Public Sub TheSettingsPagesScriptInstallsTheSqlFunctionsAgainAndARuleCallsThem()
        ' Its check lines, as its comments expect them; a second run drops what the first made.
        Assert.Equal({"1", "0", "123 456", "abc#xyz", "1", "0"}, RunSettingsScript(web))
        Assert.Equal({"1", "0", "123 456", "abc#xyz", "1", "0"}, RunSettingsScript(web))
        ' The criteria calls a function the script just installed, so the message shows for text
        ' that function returns 0 on.
        NewRule(web, "Description", "Mail", "Criteria", "dbo.fnAlreTorIsValidEmail(@Description) = 0", "Message", "Not an address: @Description")
        SaveRequest(web, "ann..x@mail.com")
        Assert.Equal({"Easy Verify Demo Mode - Not an address: ann..x@mail.com"}, web.Messages())
        SaveRequest(web, "ann@mail.example.com")
        Assert.Empty(web.Messages())
        Assert.Equal({"ann@mail.example.com"}, Query("select Description from Absences").Cast(Of String))
    End Sub

    <Fact>
    Public Sub InDemoModeOnlyTheFirstRuleThatAppliesRuns()
        ' Only the first applicable rule runs. The save-only rule does not apply on display, and
        ' of the two display rules the one with SortOrder 1 runs, although it was created last.
        NewRule(web, "Description", "Shown first", "PageID", EmployeePage, "MessageTiming", "D", "SortOrder", "2", "Message", "Second")
        NewRule(web, "Description", "Not on display", "MessageTiming", "S", "SortOrder", "1", "Message", "Save only")
        NewRule(web, "Description", "Sorted first", "PageID", EmployeePage, "MessageTiming", "D", "SortOrder", "1", "Message", "First")
        web.Get("HRMResourceCard.aspx?ID=2")
        Assert.Contains("Easy Verify Demo Mode - First", web.Messages())
        Assert.DoesNotContain("Easy Verify Demo Mode - Second", web.Messages())
    End Sub

    <Fact>
    Public Sub AnHtmlMessageShowsARecordsValueAsText()
        Call New Exact.Core.Environment().Connection.ExecUnsecure("update humres set fullname = @P1 where res_id = 2", "Ann <Sales>")
        ' In an HTML message the message's own tags stay markup, while the record's value is
        ' inserted encoded, so the brackets in the name show as text.
        NewRule(web, "Description", "Team", "PageID", EmployeePage, "MessageTiming", "D", "MessageFormat", "H", "Message", "<b>@fullname</b>")
        web.Get("HRMResourceCard.aspx?ID=2")
        Assert.Contains("<b>Ann &lt;Sales&gt;</b>", web.Html)
    End Sub

    <Fact>
    Public Sub AWorkTableAppliesItsSessionsRowsAndRecordsEachOutcome()
        Dim env As New Exact.Core.Environment()
        Dim conn = env.Connection
        conn.QueryUnsecure("exec dbo.spQuavaVan_CreateTable @P1", "Request")
        Dim known = Guid.NewGuid().ToString()
        conn.ExecUnsecure("insert into Absences (ID, Type, EmpID, Description, RequestComments) values (@P1, 1, 2, 'Old', 'Keep')", known)
        Dim session = Guid.NewGuid()
        ' _Session picks the rows that one run applies, and _SortOrder orders the outcome check
        ' below.
        Dim insert = "insert into _AlreTor_Request (ID, Description, RequestComments, _BCAction, _UpdateColumns, _SkipNulls, _SortOrder, _Session) values (@P1, @P2, @P3, @P4, @P5, @P6, @P7, @P8)"
        ' Update of the known record: with _SkipNulls set, the null RequestComments is skipped, so
        ' Keep survives while Description becomes New text.
        conn.ExecUnsecure(insert, New Object() {known, "New text", Nothing, 1, "Description, RequestComments", True, 1, session})
        conn.ExecUnsecure(insert, New Object() {Nothing, "Added", "By table", 0, Nothing, False, 2, session})
        Dim missing = Guid.NewGuid().ToString()
        ' An update of an ID that no record has, which fails with Not found and status 2.
        conn.ExecUnsecure(insert, New Object() {missing, "Nowhere", Nothing, 1, Nothing, False, 3, session})
        ' A row of another session stays untouched with status 0 and does not rename the known
        ' record.
        conn.ExecUnsecure(insert, New Object() {known, "Other run", Nothing, 1, Nothing, False, 4, Guid.NewGuid()})
        ' The run throws for the failed row, yet the session's other rows are applied and each
        ' row's outcome is written, as the two asserts below show.
        Dim failure = Assert.ThrowsAny(Of Exception)(Sub() Call New QuavaVan.General.ExecuteTableHelper(env).ExecuteTable("_AlreTor_Request", session))
        Assert.Contains("Not found", failure.Message)
        Assert.Equal({"Added/By table", "New text/Keep"}, Query("select concat(Description, '/', RequestComments) from Absences order by Description").Cast(Of String))
        Assert.Equal({"1", "1", "2 Not found: Request " & missing, "0"}, Query("select trim(concat(_Status, ' ', _ErrorMessage)) from _AlreTor_Request order by _SortOrder").Cast(Of String))
        ' A table that is not a work table is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() Call New QuavaVan.General.ExecuteTableHelper(env).ExecuteTable("Absences", session))
    End Sub
End Class
