Imports SelmeRo.Synergy.General
Imports Xunit

''' <summary>Sending and following a dossier through the client helper, as the jobs and pages do.</summary>
Public Class SelmeRoFlowTests
    ''' <summary>
    ''' A new SelmeRoData per test gives a fresh database; the e-signing server is shared through
    ''' its static fixture.
    ''' </summary>
    Private ReadOnly data As New SelmeRoData()

    ''' <summary>
    ''' Reads the dossier to create by its ID and sends the first result over a client for its
    ''' connection, returning the service's dossier ID; helper and client are disposed after each
    ''' call.
    ''' </summary>
    Private Function Send(dossierID As String) As Integer
        Dim dossiers = New Queries.GetDossiersToCreate(data.Env).GetDossiersToCreate(CStr(dossierID), 0, True)
        Using helper = StiplyClientHelper.Instance(data.Env), client = helper.GetClient(dossiers(0).ConnectionId)
            Return helper.CreateDossier(client, dossiers(0))
        End Using
    End Function

    ''' <summary>
    ''' Same path for a status update; the result holds the dossier's new status and per-signer
    ''' statuses in Signees.
    ''' </summary>
    Private Function Update(dossierID As String) As StatusUpdateDossierInfo
        Dim dossiers = New Queries.GetDossiersToUpdate(data.Env).GetDossiersToUpdate(CStr(dossierID), 0)
        Using helper = StiplyClientHelper.Instance(data.Env), client = helper.GetClient(dossiers(0).ConnectionId)
            Return helper.UpdateDossier(client, dossiers(0))
        End Using
    End Function

    <Fact>
    Public Sub ASentDossierIsSignedAndItsDocumentsAndIdinComeBackOnTheRequests()
        Dim id = data.NewDossier("Lease")
        Dim ann = data.NewSigner(id, "ann@example.com")
        Dim idin = data.NewSigner(id, "idin.iris@example.com")
        ' FreeBoolField_01 is set on the dossier only once both signers exist, then it is sent;
        ' the server gets the signers in the order they were created.
        data.Save(id, "FreeBoolField_01", True)
        Dim serviceID = Send(id)
        Assert.Equal(1, data.Value("select Status from Absences where ID = @P1", id))
        Assert.Equal(CStr(serviceID), data.Value("select FreeTextField_15 from Absences where ID = @P1", id))
        Assert.Equal("invitation_sent", data.Value("select FreeTextField_14 from Absences where ID = @P1", ann))
        Dim sent = SelmeRoData.ESign.Server.SignRequests.Single(Function(r) r.Id = serviceID)
        Assert.Equal({"ann@example.com", "idin.iris@example.com"}, sent.Signers.Select(Function(s) s.Email).ToArray())
        Assert.Equal("2w", sent.Term)

        SelmeRoData.ESign.Sign("ann@example.com")
        ' The token that a later use fetches is stored too.
        data.Env.Connection.ExecUnsecure("update SelmeRoConnections set OAuth = null")
        ' After the first signer signs, the second is still invited, the first is completed and
        ' the dossier keeps status 1.
        Assert.Equal("invitation_sent", Update(id).Signees(1).NewStatus)
        Assert.Contains("access_token", CStr(data.Value("select OAuth from SelmeRoConnections where ID = @P1", data.ConnectionId)))
        Assert.Equal("completed", data.Value("select FreeTextField_14 from Absences where ID = @P1", ann))
        Assert.Equal(1, data.Value("select Status from Absences where ID = @P1", id))

        ' The iDIN signer posts name, date of birth and BIN; the dossier then completes, all three
        ' requests get status 4, the service's files join the contract, and the iDIN name and the
        ' log's completion are stored.
        SelmeRoData.ESign.Sign("idin.iris@example.com", "idin_name", "Iris Example", "idin_date_of_birth", "1990-05-01", "idin_bin", "NL-BIN-1")
        Assert.Equal("completed", Update(id).NewStatus)
        Assert.Equal({4, 4, 4}, CType(data.Env.Connection.QueryUnsecure("select Status from Absences where ID in (@P1, @P2, @P3)", {id, ann, idin}, Exact.Data.EDLQueryOptions.FirstColumn), Object()).Cast(Of Integer).ToArray())
        Dim files = data.Env.Connection.QueryUnsecure("select AttachmentFileName from Attachments where Entity = @P1 order by 1", id, Exact.Data.EDLQueryOptions.FirstColumn)
        Assert.Equal({"Dossier.zip", "Proof.pdf", "contract.pdf"}, CType(files, Object()).Cast(Of String).ToArray())
        Assert.Equal("Iris Example", data.Value("select Name from SelmeRoiDin where RequestID = @P1", idin))
        Assert.True(CBool(data.Value("select IsCompleted from SelmeRoLog where StiplyID = @P1", serviceID)))
    End Sub

    <Fact>
    Public Sub ADossierThatExpiresWithNoOpenSignerIsClosed()
        Dim id = data.NewDossier("Lease")
        Dim ann = data.NewSigner(id, "ann@example.com")
        data.Save(id, "FreeBoolField_01", True)
        Dim serviceID = Send(id)
        ' The only signer is set to status 4 directly and the server's request expires yesterday,
        ' so the update closes the dossier with status 2 and "dossier_expired".
        data.Env.Connection.ExecUnsecure("update Absences set Status = 4 where ID = @P1", ann)
        SelmeRoData.ESign.Server.SignRequests.Single(Function(r) r.Id = serviceID).ExpiresAt = Date.Now.AddDays(-1)
        Update(id)
        Assert.Equal(2, data.Value("select Status from Absences where ID = @P1", id))
        Assert.Equal("dossier_expired", data.Value("select FreeTextField_14 from Absences where ID = @P1", id))
    End Sub
End Class
