Imports SelmeRo.Application
Imports SelmeRo.Models
Imports SelmeRo.Models.Enums
Imports Xunit

''' <summary>The service client (004) against the replacement e-signing server.</summary>
Public Class StiplyClientTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit calls Dispose after each test, so every test gets its own server fixture and it is
    ''' shut down afterwards.
    ''' </summary>
    Private ReadOnly esign As New ESignFixture()

    Public Sub Dispose() Implements IDisposable.Dispose
        esign.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a valid dossier with one document and no attachments: a term of two weeks, signed in
    ''' order, with ExternalKey 101.
    ''' </summary>
    Private Shared Function NewDossier(ParamArray signers As Create.Signer()) As Create.Dossier
        Return New Create.Dossier With {
            .Title = "Contract", .ExternalKey = "101", .TermCount = 2, .TermPeriod = TermPeriods.Week,
            .SigningSequence = SigningSequences.Sequential,
            .Documents = New List(Of Create.Document) From {New Create.Document With {.FileName = "contract.pdf", .Body = Text.Encoding.ASCII.GetBytes("%PDF-1.4 contract")}},
            .Attachments = New List(Of Create.Attachment),
            .Signers = signers.ToList()}
    End Function

    ''' <summary>
    ''' The signer's name is the part of the address before the @; each signer gets one mandatory
    ''' signature field.
    ''' </summary>
    Private Shared Function Signer(email As String, Optional role As SignerRoles = SignerRoles.Signer) As Create.Signer
        Return New Create.Signer With {.Name = email.Split("@"c)(0), .Email = email, .Role = role, .Language = Languages.English,
            .Fields = New List(Of Create.SignerField) From {New Create.SignerField With {.Name = "signature1", .Type = FieldTypes.Signature, .Mandatory = True}}}
    End Function

    <Fact>
    Public Sub ASentDossierIsReadBackWithItsSignersProgressAndSignedDocuments()
        Using client As New StiplyClient(esign.Settings(), Nothing)
            ' Result blocks until the call finishes; the signers come back in the order sent, with
            ' their roles.
            Dim sent = client.CreateDossier(NewDossier(Signer("ann@example.com"), Signer("bob@example.com", SignerRoles.CC))).Result
            Assert.Equal(DossierStatus.Published, sent.Status)
            Assert.Equal(SigningSequences.Sequential, sent.SigningSequence)
            Assert.Equal(New SignerRoles() {SignerRoles.Signer, SignerRoles.CC}, sent.Signers.Select(Function(s) s.Role).ToArray())
            Assert.Equal(Languages.English, sent.Signers(0).Language)
            ' TermCount 2 with TermPeriod Week puts the expiry 2 × 7 = 14 days from today.
            Assert.Equal(Date.Today.AddDays(14), sent.ExpiresAt.Date)
            ' Before anyone has signed, there is nothing to download and the call returns Nothing.
            Assert.Null(client.DownloadAllDocuments(sent.Id).Result)

            esign.Sign("ann@example.com")
            Dim ann = client.GetSigner(sent.Id, sent.Signers(0).Id).Result
            Assert.Equal({"invitation_sent", "completed", "mail_signed_doc_to_signer_sent"}, ann.Progress.Select(Function(p) p.Action).ToArray())
            Dim docs = client.DownloadAllDocuments(sent.Id).Result
            ' After signing, the download yields a ZIP, a proof document and the signed document,
            ' named after ExternalKey 101 and the original file name.
            Assert.Equal(New ResultDocument.DocumentTypes() {ResultDocument.DocumentTypes.ZIP, ResultDocument.DocumentTypes.ProofDocument, ResultDocument.DocumentTypes.Document}, docs.Select(Function(d) d.DocumentType).ToArray())
            Assert.Equal({"101.zip", "101.pdf", "contract.pdf"}, docs.Select(Function(d) d.Filename))
            Assert.StartsWith("%PDF", Text.Encoding.ASCII.GetString(docs(1).Document))
            Assert.Equal(DossierStatus.Completed, client.GetDossier(sent.Id).Result.Status)
        End Using
    End Sub

    <Fact>
    Public Sub AnInvalidDossierIsRefusedBeforeItIsSentAndAnUnknownOneIsNotFound()
        Using client As New StiplyClient(esign.Settings(), Nothing)
            Dim noSigner = NewDossier(Signer("cc@example.com", SignerRoles.CC))
            ' Wait wraps the task's failure in an AggregateException; the inner
            ' ValidationException carries the validator's errors.
            Dim ex = Assert.Throws(Of AggregateException)(Sub() client.CreateDossier(noSigner).Wait())
            Dim errors = CType(ex.InnerException, ValidationException).ValidationResult.Errors
            ' A dossier whose only signer is CC is refused on Role with a minimum of 1, and the
            ' request never reaches the server.
            Assert.Contains(errors, Function(e) e.PropertyName = "Role" AndAlso e.MinimumValue = 1)
            Assert.Empty(esign.Server.SignRequests)

            Dim notFound = Assert.Throws(Of AggregateException)(Sub() client.GetDossier(999).Wait())
            ' An unknown dossier ID fails with the service's not-found message.
            Assert.Equal("Record not found", notFound.InnerException.Message)
        End Using
    End Sub

    <Fact>
    Public Sub TheValidatorChecksSignersFieldsSequenceAndTotalSize()
        Dim approverInParallel = NewDossier(Signer("ann@example.com"), Signer("boss@example.com", SignerRoles.Approver))
        approverInParallel.SigningSequence = SigningSequences.Parallel
        ' An approver is refused when signing runs in parallel.
        Assert.Contains(CreateDossierValidator.Validate(approverInParallel).Errors, Function(e) e.PropertyName = "SigningSequence")
        Dim radio = Signer("ann@example.com")
        radio.Fields = New List(Of Create.SignerField) From {New Create.SignerField With {.Name = "a", .Type = FieldTypes.Radio}, New Create.SignerField With {.Name = "b", .Type = FieldTypes.Radio}}
        Dim errors = CreateDossierValidator.Validate(NewDossier(radio)).Errors
        ' Two radio fields give exactly one FieldGroup error and also a Role error with a minimum
        ' of 0.
        Assert.Equal(1, errors.Where(Function(e) e.PropertyName = "FieldGroup").Count())
        Assert.Contains(errors, Function(e) e.PropertyName = "Role" AndAlso e.MinimumValue = 0)
        ' AllowAddFields removes the Role error: the later error list holds only FieldGroup,
        ' TermCount and Total size.
        radio.AllowAddFields = True
        Dim big = NewDossier(radio)
        ' VB array bounds are inclusive, so this body is 18,000,001 bytes, enough to fail the
        ' total size check; TermCount 10 with weeks fails as well.
        big.Documents(0).Body = New Byte(18000000) {}
        big.TermCount = 10
        errors = CreateDossierValidator.Validate(big).Errors
        Assert.Equal({"FieldGroup", "TermCount", "Total size"}, errors.Select(Function(e) e.PropertyName).OrderBy(Function(n) n))
        Assert.True(CreateDossierValidator.Validate(NewDossier(Signer("ann@example.com"))).OK)
    End Sub

    <Fact>
    Public Sub ARefusedCallIsRetriedAfterTheWaitThatTheServiceAsks()
        ' The server accepts two calls per one-second window, so the create and three reads, four
        ' calls in all, must run into a refusal; the client waits and retries, which the elapsed
        ' time shows.
        esign.Server.MaxRequests = 2
        esign.Server.Window = TimeSpan.FromSeconds(1)
        Using client As New StiplyClient(esign.Settings(), Nothing)
            Dim sent = client.CreateDossier(NewDossier(Signer("ann@example.com"))).Result
            Dim watch = Diagnostics.Stopwatch.StartNew()
            For i = 1 To 3
                Assert.Equal(sent.Id, client.GetDossier(sent.Id).Result.Id)
            Next
            Assert.True(watch.Elapsed.TotalSeconds >= 0.5, watch.Elapsed.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ACallThatTheServiceKeepsRefusingFailsAfterFiveTries()
        ' With no call allowed, every try is refused and the client gives up after five tries.
        esign.Server.MaxRequests = 0
        esign.Server.Window = TimeSpan.FromSeconds(1)
        Using client As New StiplyClient(esign.Settings(), Nothing)
            Dim reading = client.GetDossier(1)
            ' Wait with a timeout returns False instead of throwing, so the assertion only passes
            ' if the task fails within the thirty seconds.
            Dim ex = Assert.Throws(Of AggregateException)(Sub() reading.Wait(TimeSpan.FromSeconds(30)))
            Assert.Equal("Retried 5 times, failed.", ex.InnerException.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ReminderExtendCancelAndDeleteReachTheService()
        Using client As New StiplyClient(esign.Settings(), Nothing)
            Dim sent = client.CreateDossier(NewDossier(Signer("ann@example.com"))).Result
            client.SendReminder(sent.Id).Wait()
            client.ExtendTermOfDossier(sent.Id, New Update.ExtendTerm With {.TermCount = 3, .TermPeriod = TermPeriods.Day}).Wait()
            Assert.Equal(sent.ExpiresAt.AddDays(3), client.GetDossier(sent.Id).Result.ExpiresAt)
            ' The service refuses an extension with TermCount 10.
            Assert.Throws(Of AggregateException)(Sub() client.ExtendTermOfDossier(sent.Id, New Update.ExtendTerm With {.TermCount = 10}).Wait())
            client.CancelDossier(sent.Id, New Update.CancelDossier With {.NotifySigners = True}).Wait()
            Dim progress = client.GetDossierProgress(sent.Id).Result.Select(Function(p) p.Action).ToList()
            ' The progress lists the service's actions in the order they happened, ending with the
            ' cancel.
            Assert.Equal({"sign_request_created", "invitation_sent", "reminder_sent", "term_extended", "canceled"}, progress)
            Assert.Equal(DossierStatus.Canceled, client.GetDossier(sent.Id).Result.Status)
            client.DeleteDossier(sent.Id).Wait()
            Assert.Empty(esign.Server.SignRequests)
        End Using
    End Sub
End Class
