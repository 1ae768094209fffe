Imports Exact.Repository
Imports SelmeRo.Synergy.General
Imports Xunit

''' <summary>The rules on dossier and signer requests (009) and the dossier validation (008).</summary>
Public Class SelmeRoRulesTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts with its own SelmeRoData.
    ''' </summary>
    Private ReadOnly data As New SelmeRoData()

    ''' <summary>
    ''' Sends a ready dossier without going through a page: the dossier query returns what is to be
    ''' created for this ID, and the helper creates the first entry at the service with a client for
    ''' that entry's connection, disposing both afterwards.
    ''' </summary>
    Private Function SentDossier(ParamArray signers As String()) As String
        Dim id = data.NewDossier("Lease", signers)
        data.Save(id, "FreeBoolField_01", True)
        Dim dossiers = New Queries.GetDossiersToCreate(data.Env).GetDossiersToCreate(CStr(id), 0, True)
        Using helper = StiplyClientHelper.Instance(data.Env), client = helper.GetClient(dossiers(0).ConnectionId)
            helper.CreateDossier(client, dossiers(0))
        End Using
        Return id
    End Function

    Private Function ServiceRequest(id As String) As ESign.SignRequest
        ' FreeTextField_15 holds the service's request ID once the dossier is sent;
        ' SingleOrDefault returns Nothing once the server no longer holds that request.
        Dim serviceID = CInt(data.Value("select FreeTextField_15 from Absences where ID = @P1", id))
        Return SelmeRoData.ESign.Server.SignRequests.SingleOrDefault(Function(r) r.Id = serviceID)
    End Function

    <Fact>
    Public Sub AnExtensionDateOfASentDossierExtendsItsTermAtTheServiceOneDateAtATime()
        Dim id = SentDossier("ann@example.com")
        Dim expires = ServiceRequest(id).ExpiresAt
        ' The minimum extension date is derived from the dossier's StartDate; a date one day
        ' before it is refused by the save.
        Dim minimum = Helpers.GetMinimumDateForExtension(CDate(data.Value("select StartDate from Absences where ID = @P1", id)), "1", 2)
        Dim ex = Assert.Throws(Of Exception)(Sub() data.Save(id, "FreeDateField_01", minimum.AddDays(-1)))
        Assert.StartsWith("Termijn voor verlengen moet in de toekomst vallen", ex.Message)
        ' A first extension date three days past the minimum moves the service's expiry by four
        ' days; a second date thirty days past the minimum, in FreeDateField_02, adds four weeks
        ' more, giving 4 + 28 days in all.
        data.Save(id, "FreeDateField_01", minimum.AddDays(3))
        Assert.Equal(expires.AddDays(4), ServiceRequest(id).ExpiresAt)
        data.Save(id, "FreeDateField_02", minimum.AddDays(30))
        Assert.Equal(expires.AddDays(4 + 4 * 7), ServiceRequest(id).ExpiresAt)
        ' Setting both extension dates in one save is refused, whatever the dates.
        ex = Assert.Throws(Of Exception)(Sub() data.Save(id, "FreeDateField_01", minimum.AddDays(5), "FreeDateField_02", minimum.AddDays(40)))
        Assert.Equal("U kunt niet beide verlengdatums tegelijk gebruiken.", ex.Message)
    End Sub

    <Fact>
    Public Sub AnExtensionThatTheServiceRefusesStopsTheSave()
        Dim id = SentDossier("ann@example.com")
        ' With the service's request canceled, the service refuses the extension and its error
        ' stops the save.
        ServiceRequest(id).Status = "canceled"
        Dim minimum = Helpers.GetMinimumDateForExtension(CDate(data.Value("select StartDate from Absences where ID = @P1", id)), "1", 2)
        Dim ex = Assert.Throws(Of Exception)(Sub() data.Save(id, "FreeDateField_01", minimum.AddDays(3)))
        Assert.Contains("cannot be extended", ex.Message)
    End Sub

    <Fact>
    Public Sub ANewTitleOfAnOpenDossierGoesToItsSigners()
        Dim id = data.NewDossier("Lease", "ann@example.com")
        ' Renaming an open dossier copies the new title to its signer rows.
        data.Save(id, "Description", "Lease 2024")
        Assert.Equal("Lease 2024", data.Value("select Description from Absences where RelatedRequestID = @P1", id))
    End Sub

    <Fact>
    Public Sub DeletingADossierDeletesItAtTheServiceAndItsRequestsInOneTransaction()
        Dim id = SentDossier("ann@example.com", "bob@example.com")
        Dim signerIDs = CType(data.Env.Connection.QueryUnsecure("select ID from Absences where RelatedRequestID = @P1 order by HID", id, Exact.Data.EDLQueryOptions.FirstColumn), Object())
        Dim sent = ServiceRequest(id)
        Dim bc As New BusinessComponent(data.Env, "Request")
        bc.Edit(signerIDs(0))
        ' A signer row cannot be deleted by itself; it has to go through its dossier.
        Assert.Equal("Verwijderen van dit verzoek moet via het dossier verzoek gebeuren.", Assert.Throws(Of Exception)(Sub() bc.Delete()).Message)
        Dim count = Function() data.Value("select count(*) from Absences where ID in (@P1, @P2, @P3)", id, signerIDs(0), signerIDs(1))

        ' The test database is SQLite; this trigger aborts only the delete of the dossier row, so
        ' the delete fails halfway through.
        data.Env.Connection.ExecUnsecure("create trigger KeepDossier before delete on Absences when old.ID = '" & id & "' begin select raise(abort, 'kept'); end")
        bc.Edit(id)
        Assert.ThrowsAny(Of Exception)(Sub() bc.Delete())
        ' The service request is already gone when the database delete fails, yet all three rows
        ' are still there, so the row deletes are rolled back together.
        Assert.DoesNotContain(sent, SelmeRoData.ESign.Server.SignRequests)
        Assert.Equal(3L, count())

        data.Env.Connection.ExecUnsecure("drop trigger KeepDossier")
        bc.Edit(id)
        bc.Delete()
        Assert.Equal(0L, count())
    End Sub

    <Fact>
    Public Sub ASignerNeedsAContactPointOfADossierAndDistinctUploadLabels()
        Dim id = data.NewDossier("Lease")
        ' Every case saves a new signer of this dossier, with the given fields appended to Type
        ' and RelatedRequestID, and returns the message the save throws.
        Dim refused = Function(fields As Object()) Assert.Throws(Of Exception)(Sub() data.Save(Nothing, New Object() {"Type", SelmeRoData.Signer, "RelatedRequestID", id}.Concat(fields).ToArray())).Message
        Assert.Equal("U dient 1 van de velden voor ondertekenaar te vullen.", refused({}))
        Assert.Equal("E-mail adres bij de contactpersoon ontbreekt.", refused({"CustomerContactID", 2}))
        Assert.Equal("Zakelijk e-mail adres bij de medewerker ontbreekt.", refused({"EmployeeID", 3, "FreeBoolField_05", True}))
        ' With FreeIntField_02 set to 1 a signer with only a name and an e-mail address is refused
        ' for lacking a mobile number.
        Assert.Equal("Mobiel nummer ontbreekt.", refused({"FreeTextField_02", "Ann", "FreeTextField_03", "ann@example.com", "FreeIntField_02", 1}))
        ' Upload labels are compared without regard to case or leading spaces, so " id card"
        ' counts as a repeat of "ID card".
        Assert.Equal("De tekst voor Upload document 2 is reeds eerder gebruikt in dit verzoek.", refused({"CustomerContactID", 1, "FreeBoolField_01", True, "FreeTextField_06", "Please upload", "FreeTextField_07", "ID card", "FreeTextField_08", " id card"}))
        Dim other = data.Save(Nothing, "Type", SelmeRoData.Error, "Description", "Not a dossier")
        ' The related request must be a dossier; an error-type request is refused.
        Assert.Equal("Dossier verzoek is het verkeerde verzoektype.", Assert.Throws(Of Exception)(Sub() data.Save(Nothing, "Type", SelmeRoData.Signer, "RelatedRequestID", other, "CustomerContactID", 1)).Message)
        data.NewSigner(id, "ann@example.com", "EmployeeID", 2, "FreeBoolField_05", True)
        Assert.Equal("ann@example.com", data.Value("select h.mail from Absences a join humres h on h.res_id = a.EmpID where a.RelatedRequestID = @P1", id))
    End Sub

    <Fact>
    Public Sub ADossierIsReadyOnlyWithADocumentSignersWithDistinctAddressesAndValidPhones()
        Dim id = data.NewDossier("Lease", "ann@example.com")
        ' The second signer's address differs from the first only in case, and the uniqueness
        ' check still refuses it; its phone text with a letter in it is refused too.
        data.NewSigner(id, "ANN@example.com", "FreeIntField_02", 1, "FreeTextField_04", "06-12a45")
        data.NewSigner(id, "carl@example.com", "FreeTextField_10", "0")
        Dim ex = Assert.Throws(Of Exception)(Sub() data.Save(id, "FreeBoolField_01", True))
        ' The error text holds one problem per CRLF-separated line; the "Mandatory: " prefix is
        ' stripped before the lines are compared.
        Assert.Equal({"Validation error", "", "Gebruik handtekening", "Telefoonnummer ongeldig bij: ANN", "Alle e-mail adressen moeten uniek zijn."},
                     ex.Message.Split({vbCrLf}, StringSplitOptions.None).Select(Function(l) l.Replace("Mandatory: ", "")).ToArray())
        Assert.True(Validators.IsValidPhoneNumber("+31 (6) 1234-5678"))
        ' Spaces, parentheses and dashes are accepted around the digits, but eighteen digits are
        ' too many.
        Assert.False(Validators.IsValidPhoneNumber("+31 6 1234 5678 9012 34"))
    End Sub
End Class
