Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>QuavaVan's pages and the rules that they set up, run by the host on a fresh database, unlicensed (demo mode).</summary>
Public Class QuavaVanPagesTests
    Private ReadOnly web As HostSession

    Public Sub New()
        HostSession.FreshDatabase()
        web = New HostSession()
    End Sub

    <Fact>
    Public Sub TheListFiltersByPageAndTheAdminSwitchesARuleOff()
        NewRule(web, "Description", "On save", "Message", "Refused")
        NewRule(web, "Description", "On the card", "PageID", EmployeePage, "MessageTiming", "D", "Message", "Shown")
        Dim list = web.Get("QuavaVanVerifications.aspx")
        Assert.Contains(">On save<", list)
        Assert.Contains(">On the card<", list)
        web.Post(Fields("FilterPage", EmployeePage))
        Assert.DoesNotContain(">On save<", web.Html)
        Dim id = Values(web.Html, "ChangeActiveState\('([0-9a-f-]+)'\)").Single()
        web.Post(Fields("FilterPage", EmployeePage, "ChangeState", id))
        Assert.False(CBool(Query("select Active from QuavaVanVerifications where Description = 'On the card'").Single()))
        Assert.Contains("selected>Employee<", web.Get("QuavaVanVerifications.aspx"))
    End Sub

    <Fact>
    Public Sub TheCardRefusesAMessageRuleWithoutMessageAndCopiesARuleInactive()
        NewRule(web, "Description", "Long trips")
        Assert.Contains("Mandatory: Message", web.Messages())
        NewRule(web, "Description", "Long trips", "Message", "Too long")
        Dim id = Query("select ID from QuavaVanVerifications").Single()
        For i = 1 To 2
            web.Get("QuavaVanVerification.aspx?BCAction=1&ID=" & CStr(id))
            web.Post(Fields("BCAction", "7", "MakeCopy", "1"))
        Next
        Assert.Equal({"Long trips/1", "Long trips (Copy 1)/0", "Long trips (Copy)/0"}, Query("select concat(Description, '/', Active) from QuavaVanVerifications order by Description").Cast(Of String))
    End Sub
End Class
