/*
 * Runs the scheduled dossier jobs end to end against a local sign server and a fresh database for
 * each test. The constructor points the host at a new database file, stores the request-type and
 * server settings and a connection row, and captures console output; Dispose restores the console.
 * ReadyDossier builds rows through Save. A test then runs the jobs either through their public
 * Start, which stops at the licence check, or through JobRun.Handle, which sets private fields by
 * reflection and calls HandleProcess. Finally it reads back statuses, the log and the requests the
 * server received.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Exact.Core;
using Exact.Data;
using Exact.Repository;
using SelmeRo.Synergy.Jobs;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SelmeRo.Jobs.Tests
{
    /// <summary>The scheduled jobs (003): unlicensed they stop at the check; behind it they send and follow dossiers.</summary>
    public class JobsTests : IDisposable
    {
        // One server for all tests: the client helper is one per process and keeps its connections.
        static readonly ESign.SignServer esign = StartServer();
        readonly Exact.Core.Environment env;
        readonly StringWriter log = new StringWriter();
        readonly TextWriter console = Console.Out;

        /// <summary>
        /// Binding port 0 lets the OS pick a free loopback port. The listener stops at once so the
        /// sign server can bind that port itself.
        /// </summary>
        static ESign.SignServer StartServer()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            var server = new ESign.SignServer(port, "7", "secret");
            server.Start();
            return server;
        }

        public JobsTests()
        {
            var root = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!File.Exists(Path.Combine(root.FullName, "Enterprise.sln"))) root = root.Parent;
            System.Environment.SetEnvironmentVariable("HOST_WEBROOT", Path.Combine(root.FullName, "out", "web"));
            // xUnit builds a new class instance for every test, so each test gets its own empty
            // database file named with a fresh GUID.
            System.Environment.SetEnvironmentVariable("HOST_DB", Path.Combine(Path.GetTempPath(), "jobstest-" + Guid.NewGuid().ToString("N") + ".db"));
            env = new Exact.Core.Environment();
            // The dossier, signer and error type settings point to 301, 302 and 303, the same
            // numbers that Save and the queries below use.
            env.set_Setting(SettingType.Company, "AlreTorSelmeRoReqTypeDossier", null, "301");
            env.set_Setting(SettingType.Company, "AlreTorSelmeRoReqTypeSigner", null, "302");
            env.set_Setting(SettingType.Company, "AlreTorSelmeRoReqTypeError", null, "303");
            env.set_Setting(SettingType.Company, "AlreTorSelmeRoURL", null, esign.BaseUrl);
            env.Connection.ExecUnsecure("insert into SelmeRoConnections (Name, ClientId, Secret) values ('Main', 7, 'secret')");
            // Console output is the job log that the assertions search. Because the console is
            // process-wide, tests run one at a time under the assembly attribute.
            Console.SetOut(log);
        }

        public void Dispose() => Console.SetOut(console);

        string Save(object id, params object[] fields)
        {
            var bc = new BusinessComponent(env, "Request");
            if (id == null) bc.AddNew(); else bc.Edit(id);
            // Fields come as name/value pairs: "Type", 301, "Description", "Lease" sets two
            // properties. An odd count would index past the array end. A null id adds a row; any
            // other id edits that row.
            for (var i = 0; i < fields.Length; i += 2) bc.get_Prop((string)fields[i]).Value = fields[i + 1];
            Assert.True(bc.Update(), string.Join("; ", bc.Errors));
            return Convert.ToString(bc.get_Prop("ID").Value);
        }

        /// <summary>A dossier with a document and one signer per e-mail address, set ready to send.</summary>
        string ReadyDossier(string title, params string[] emails)
        {
            var doc = Guid.NewGuid().ToString();
            env.Connection.ExecUnsecure("insert into BacoDiscussions (ID, Type, Status, Subject) values (@P1, 0, 30, 'contract.pdf')", doc);
            new Exact.Documents.Common.DocFunctionsInc(env).InsertDocumentAttachment(doc, 2, "contract.pdf", System.Text.Encoding.ASCII.GetBytes("%PDF-1.4 " + title));
            var id = Save(null, "Type", 301, "Description", title, "DocumentID", doc, "FreeIntField_01", 0, "FreeIntField_02", 2, "FreeTextField_02", "1", "FreeIntField_05", 1, "FreeBoolField_01", false);
            foreach (var email in emails)
                Save(null, "Type", 302, "RelatedRequestID", id, "FreeTextField_02", email.Split('@')[0], "FreeTextField_03", email, "FreeIntField_01", 0, "FreeIntField_02", 0,
                     "FreeIntField_03", 4, "FreeTextField_10", "1", "FreeTextField_11", "0", "FreeTextField_12", "0", "FreeTextField_13", "0", "FreeBoolField_01", false);
            // The ready flag is switched on in a separate edit, made only after all signer rows
            // exist.
            Save(id, "FreeBoolField_01", true);
            return id;
        }

        /// <summary>
        /// Returns one scalar, boxed as the database returns it, which is why counts below compare
        /// with 1L and statuses with int.
        /// </summary>
        object Value(string sql, object id) => env.Connection.QueryUnsecure(sql, id, EDLQueryOptions.SingleValue);

        [Fact]
        public void UnlicensedTheJobsLogTheLicenceErrorAndSendNothing()
        {
            var id = ReadyDossier("Lease", "ann@example.com");
            var count = esign.SignRequests.Count;
            new CreateDossiers().Start(env);
            new UpdateDossiers().Start(env);
            // Each of the two jobs logs the licence error once, so exactly two lines match.
            Assert.Equal(2, log.ToString().Split('\n').Count(l => l.StartsWith("pltError: You need a license in order to use this product.")));
            Assert.Equal(count, esign.SignRequests.Count);
            // The dossier's status is still 0, so neither job changed it.
            Assert.Equal(0, Value("select Status from Absences where ID = @P1", id));
        }

        [Fact]
        public void BehindTheCheckDossiersAreSentFollowedAndAFailedSendBecomesAnErrorRequest()
        {
            var good = ReadyDossier("Lease", "ann@example.com", "bob@example.com");
            var bad = ReadyDossier("Broken", "carl@example.com");
            // 12 is above the maximum of 9 that the error text below reports, so sending this
            // dossier fails.
            env.Connection.ExecUnsecure("update Absences set FreeIntField_02 = 12 where ID = @P1", bad);
            // Handle bypasses Start, and with it the licence check.
            JobRun.Handle(new CreateDossiers(), env);
            Assert.Equal(1, Value("select Status from Absences where ID = @P1", good));
            var sent = esign.SignRequests.Last();
            Assert.Equal("Lease", sent.Title);
            Assert.Contains("Number of dossiers to create: 2", log.ToString());
            // The failed send produces one type-303 request with status 1, whose FreeGuidField_01
            // holds the failed dossier's ID.
            Assert.Equal(1L, Value("select count(*) from Absences where Type = 303 and Status = 1 and FreeGuidField_01 = @P1", bad));
            Assert.Contains("Dossier.TermCount (Maximum value is 9)", (string)Value("select RequestComments from Absences where Type = 303", null));

            // Once every signer has signed through the server's form, the update job sees the
            // dossier completed and moves it to status 4.
            foreach (var s in sent.Signers) SignOn(s);
            JobRun.Handle(new UpdateDossiers(), env);
            Assert.Equal(4, Value("select Status from Absences where ID = @P1", good));
            Assert.Contains("Dossier update: completed for request", log.ToString());
        }

        static void SignOn(ESign.Signer s)
        {
            // Posts a multipart form with action=sign to sign/{key} and blocks until the server
            // replies.
            using (var http = new System.Net.Http.HttpClient())
            using (var form = new System.Net.Http.MultipartFormDataContent { { new System.Net.Http.StringContent("sign"), "action" } })
                http.PostAsync(esign.BaseUrl + "sign/" + s.Key, form).Wait();
        }
    }

    /// <summary>Starts a job behind its licence check: the environment and logger that its start sets, then its work.</summary>
    static class JobRun
    {
        const System.Reflection.BindingFlags Inside = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;

        public static void Handle(JobsBase job, Exact.Core.Environment env)
        {
            // GetField returns private fields only from the type that declares them, so
            // ProcessBase and JobsBase are each asked for their own environment and connection
            // fields.
            typeof(ProcessBase).GetField("env", Inside).SetValue(job, env);
            typeof(ProcessBase).GetField("conn", Inside).SetValue(job, env.Connection);
            typeof(JobsBase).GetField("mEnv", Inside).SetValue(job, env);
            typeof(JobsBase).GetField("mConn", Inside).SetValue(job, env.Connection);
            typeof(JobsBase).GetField("mLogger", Inside).SetValue(job, new SelmeRo.Synergy.General.Logging(ref env));
            // The client helper for this environment is obtained and then disposed around the run.
            // Invoke wraps any exception from HandleProcess in a TargetInvocationException.
            using (SelmeRo.Synergy.General.StiplyClientHelper.get_Instance(env))
                typeof(JobsBase).GetMethod("HandleProcess", Inside).Invoke(job, null);
        }
    }
}
