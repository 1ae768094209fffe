/*
 * Finds dossiers that still have to be created and creates each one through a client for that
 * dossier's own connection, logging the result per dossier. A failure on one dossier is logged and
 * the loop moves on to the others. When the error request type setting is not -1, earlier error
 * requests linked to the same absence are deleted before each attempt, and a new one is written
 * after a failure. With -1, both of these steps do nothing.
 */
using System;
using System.Runtime.CompilerServices;
using SelmeRo.Synergy.General;
using Exact.Core;
using Exact.Data;
using SelmeRo.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace SelmeRo.Synergy.Jobs
{
    public class CreateDossiers : JobsBase
    {
        /// <summary>
        /// Request type used for error requests; -1 switches off both deleting and creating them.
        /// </summary>
        private int RequestType_Error;

        public CreateDossiers() : base()
        {
            RequestType_Error = -1;
        }

        internal protected override void HandleProcess()
        {
            SendDossiers();
        }

        private void SendDossiers()
        {
            var environment = mEnv;
            var dossiers = new General.Queries.GetDossiersToCreate(ref environment, false).GetDossiersToCreate("", 0, true);

            // A null or empty list ends the job before the setting is read and before any client
            // is requested.
            if (dossiers == null || dossiers.Count == 0)
                return;

            // Read once per run, only after dossiers are known to exist; a missing setting falls
            // back to -1, so error requests are skipped.
            RequestType_Error = Conversions.ToInteger(mEnv.get_Setting(SettingType.Public, "AlreTorSelmeRoReqTypeError", -1));
            mLogger.LogInfo($"Number of dossiers to create: {dossiers.Count}");

            using (var helper = StiplyClientHelper.get_Instance(mEnv))
            {
                foreach (var item in dossiers)
                {
                    var dossier = item;
                    // Each dossier gets its own client for its connection, disposed when that
                    // dossier is done.
                    using (var client = helper.GetClient(dossier.ConnectionId, false))
                    {
                        mLogger.LogInfo($"Creating dossier: {Tools.FormatHumanID(dossier.Dossier.ExternalKey)}");
                        try
                        {
                            // Old error requests are cleared before the attempt; a non-numeric
                            // ExternalKey makes this conversion throw, which lands in the catch
                            // and records a new error request.
                            DeleteErrorRequests(Conversions.ToInteger(dossier.Dossier.ExternalKey));
                            var stiplyClient = client;
                            var newDossierID = helper.CreateDossier(ref stiplyClient, ref dossier);
                            mLogger.LogInfo($"Dossier created: {newDossierID} for request {Tools.FormatHumanID(dossier.Dossier.ExternalKey)}");
                        }
                        catch (Exception exc)
                        {
                            var msg = $"Error creating dossier for {Tools.FormatHumanID(dossier.Dossier.ExternalKey)}";
                            mLogger.LogError(msg, ref exc);
                            var dossierModel = dossier.Dossier;
                            // The model is passed by ref and written back to the dossier
                            // afterwards, so any change the method makes to it is kept.
                            CreateErrorRequest(ref dossierModel, ref exc);
                            dossier.Dossier = dossierModel;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Deletes error requests whose FreeGuidField_01 holds the ID of the Absences row with this
        /// HID, together with the RequestTasks rows of those error requests. Any exception is
        /// swallowed, so cleanup never blocks creating the dossier.
        /// </summary>
        private void DeleteErrorRequests(int HID)
        {
            if (RequestType_Error != -1)
            {
                try
                {
                    // No absence for this HID means there is nothing to match error requests
                    // against, so nothing is deleted.
                    var reqID = RuntimeHelpers.GetObjectValue(mConn.QueryUnsecure("select ID from Absences where HID = @P1", HID, EDLQueryOptions.QSO_Scalar));
                    if (reqID == null)
                        return;

                    // RequestTasks rows are matched on the error requests' own IDs, so they are
                    // removed before the error requests themselves.
                    var sql = "delete from RequestTasks where RequestID in (select ID from Absences where Type = @P1 and FreeGuidField_01 = @P2);";
                    mConn.ExecUnsecure(sql, new object[] { RequestType_Error, reqID }, EDLQueryOptions.Normal);

                    sql = "delete from Absences where Type = @P1 and FreeGuidField_01 = @P2;";
                    mConn.ExecUnsecure(sql, new object[] { RequestType_Error, reqID }, EDLQueryOptions.Normal);
                }
                catch (Exception exc)
                {
                }
            }
        }

        private void CreateErrorRequest(ref SelmeRo.Models.Create.Dossier dossier, ref Exception exc)
        {
            if (RequestType_Error != -1)
            {
                try
                {
                    // The absence matched on the dossier's ExternalKey supplies the link and the
                    // employee for the error request; without it no error request is written.
                    var reqInfo = RuntimeHelpers.GetObjectValue(mConn.QueryUnsecure("select ID, SysCreator from Absences where HID = @P1", dossier.ExternalKey, EDLQueryOptions.QSO_DataSet | EDLQueryOptions.QSO_ImportSchema));
                    if (reqInfo == null)
                        return;

                    var brc = new Exact.Repository.BusinessComponent(mEnv, "Request");
                    brc.AddNew("Type", RequestType_Error);
                    brc.get_Prop("Description").Value = $"{mEnv.Term.String(4467, "Error")}: {dossier.Title}";
                    // Index 0 and 1 of the query result are read late-bound into FreeGuidField_01
                    // and EmployeeID; FreeGuidField_01 is the value DeleteErrorRequests later
                    // matches on.
                    brc.get_Prop("FreeGuidField_01").Value = RuntimeHelpers.GetObjectValue(NewLateBinding.LateIndexGet(reqInfo, new object[] { 0 }, null));
                    brc.get_Prop("EmployeeID").Value = RuntimeHelpers.GetObjectValue(NewLateBinding.LateIndexGet(reqInfo, new object[] { 1 }, null));
                    brc.get_Prop("StartDate").Value = DateTime.Now;

                    var msg = exc.Message;
                    // Adds one level of inner message only when it differs: outer "Create failed"
                    // with inner "Timeout" gives "Create failed. Timeout", while an identical
                    // inner message is not repeated.
                    if (exc.InnerException != null && exc.InnerException.Message != exc.Message)
                        msg += $". {exc.InnerException.Message}";

                    brc.get_Prop("RequestComments").Value = msg;
                    brc.Update(false);
                    brc = null;
                }
                catch (Exception exc2)
                {
                    // A failure here is only logged; the original error was already logged by the
                    // caller, and the loop moves on to the next dossier.
                    var msg = $"Error creating error request for dossier: {Tools.FormatHumanID(dossier.ExternalKey)}";
                    mLogger.LogError(msg, ref exc2);
                }
            }
        }
    }
}
