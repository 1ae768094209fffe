Imports System.IO
Imports System.Text.RegularExpressions
Imports GarlaTor.General
Imports GarlaTor.General.Models.License
Imports Xunit

''' <summary>The rules that GarlaTor's jobs rest on.</summary>
Public Class GarlaTorRulesTests

    Public Sub New()
        ' Only the database is reset, since these rules are called directly without a session.
        HostSession.FreshDatabase()
    End Sub

    <Fact>
    Public Sub ALicenceModuleStatusFollowsItsDates()
        Dim today = Date.Today
        ' statusOf builds a module with only its two dates and reads its Status.
        Dim statusOf = Function(start As Date, [end] As Date) New LicenseModule With {.StartDate = start, .EndDate = [end]}.Status
        Assert.Equal(Status.Active, statusOf(today.AddDays(-10), today.AddDays(30)))
        ' A module ending in 7 days is AboutToExpire, while one ending in 30 days is Active. One
        ' starting in 7 days is NotYetActive, while one starting in 6 days already counts as
        ' Active.
        Assert.Equal(Status.AboutToExpire, statusOf(today.AddDays(-10), today.AddDays(7)))
        Assert.Equal(Status.Expired, statusOf(today.AddDays(-30), today.AddDays(-1)))
        Assert.Equal(Status.NotYetActive, statusOf(today.AddDays(7), today.AddDays(30)))
        Assert.Equal(Status.Active, statusOf(today.AddDays(6), today.AddDays(30)))
        Assert.False(New LicenseModule With {.StartDate = today.AddDays(-30), .EndDate = today.AddDays(-1)}.IsValid)
    End Sub

    <Fact>
    Public Sub WithoutAStoredLicenceNoModuleIsFoundAndTheErrorsSaySo()
        Dim helper As New LicenseHelper(New Exact.Core.Environment())
        ' With no stored licence the lookup returns Nothing. The first error for Nothing is the
        ' no-licence message.
        Dim m = helper.GetLicenseModule(Modules.EasyList)
        Assert.Null(m)
        Assert.Equal("No valid license installed.", helper.GetLicenseModuleErrors(m)(0))
    End Sub

    <Fact>
    Public Sub EnsureCategoryKeepsAKnownIdReusesADescriptionAndCreatesTheRest()
        Dim env As New Exact.Core.Environment()
        Dim categories As New Queries.CategoriesQueries(env)
        ' A blank description gives Guid.Empty and creates no category.
        Assert.Equal(Guid.Empty, Queries.CategoriesImport.EnsureCategory(env, Guid.NewGuid(), " "))
        Dim first = Guid.NewGuid()
        ' A new ID with a padded description is kept, and the description is stored trimmed.
        Assert.Equal(first, Queries.CategoriesImport.EnsureCategory(env, first, " Finance "))
        Assert.Equal("Finance", categories.GetCategory(first).Description)
        ' A different ID with an existing description returns the existing category.
        Assert.Equal(first, Queries.CategoriesImport.EnsureCategory(env, Guid.NewGuid(), "Finance"))
        ' A known ID wins over a different description, so after all four calls only one category
        ' exists.
        Assert.Equal(first, Queries.CategoriesImport.EnsureCategory(env, first, "Renamed elsewhere"))
        Assert.Equal(1, categories.GetAllCategories().Count)
    End Sub

    <Fact>
    Public Sub AStoredConnectionStringKeepsAPasswordOutsideAscii()
        Dim helper As New ConnectionStringHelper()
        Dim connection = "Server=x;User Id=sa;Password=Wächter€;"
        ' The encrypt and decrypt round trip under the name 'Reporting' must keep the non-ASCII
        ' characters of the password.
        Assert.Equal(connection, helper.DecryptConnectionString(helper.EncryptConnectionString(connection, "Reporting"), "Reporting"))
    End Sub

    <Fact>
    Public Sub TheAdminMenuShowsOnlyWhenEveryFileThatItNeedsExists()
        ' A temporary web root holding the six files that the admin menu check looks for.
        Dim root = Path.Combine(Path.GetTempPath(), "adminmenu-" & Guid.NewGuid().ToString("N"))
        Dim files = {"bin/AlreTorAdmin.dll", "bin/AlreTorAdmin.Extensions.dll", "bin/AlreTorAdmin.General.dll", "xml/Custom.AlreTorAdmin.xml", "docs/AlreTorAdminSettings.aspx", "docs/AlreTorAdminGenerateLicense.aspx"}
        For Each f In files
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, f)))
            File.WriteAllText(Path.Combine(root, f), "")
        Next
        ' HOST_WEBROOT points the check at that root. Finally restores the harness's root even
        ' when an assertion fails.
        System.Environment.SetEnvironmentVariable("HOST_WEBROOT", root)
        Try
            Dim app As New Exact.Core.Application With {.Name = "AlreTorAdmin"}
            Assert.True(New ShowAdminMenu(New Exact.Core.Environment()).IsAllowed(app))
            ' The top menu (in docs/) links the settings page that the check found; the host reads its registrations and schemas there too.
            For Each f In {"registrations", "sql"}.SelectMany(Function(d) Directory.GetFiles(Path.Combine(HostSession.WebRoot, "App_Data", d)))
                ' Each copied file keeps its path relative to the real web root.
                Directory.CreateDirectory(Path.GetDirectoryName(root & f.Substring(HostSession.WebRoot.Length)))
                File.Copy(f, root & f.Substring(HostSession.WebRoot.Length))
            Next
            ' The top menu's "Easy admin" link must name a file that exists under docs in the
            ' temporary root.
            Dim link = Regex.Match(New HostSession().Get("TopMenu.aspx"), "href=""([^""]+)"">Easy admin<").Groups(1).Value
            Assert.True(File.Exists(Path.Combine(root, "docs", link)), link)
            ' Removing one file, files(5), is enough to hide the menu.
            File.Delete(Path.Combine(root, files(5)))
            Assert.False(New ShowAdminMenu(New Exact.Core.Environment()).IsAllowed(app))
        Finally
            System.Environment.SetEnvironmentVariable("HOST_WEBROOT", HostSession.WebRoot)
        End Try
    End Sub
End Class
