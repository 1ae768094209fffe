/*
 * Finds dossiers whose remote state must be updated, asks a client for each dossier's connection
 * to update it, and logs the resulting status. An exception for one dossier is logged and the loop
 * goes on with the next; unlike dossier creation, no error request is written.
 */
using System;
using SelmeRo.Synergy.General;
using Exact.Core;
using SelmeRo.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace SelmeRo.Synergy.Jobs
{
    public class UpdateDossiers : JobsBase
    {
        public UpdateDossiers() : base()
        {
        }

        internal protected override void HandleProcess()
        {
            SendDossiers();
        }

        private void SendDossiers()
        {
            // The query takes the environment by ref, so a local copy is passed and the job's
            // own environment stays as it is.
            var environment = mEnv;
            var dossiers = new General.Queries.GetDossiersToUpdate(ref environment, false).GetDossiersToUpdate("", 0);

            // A null or empty list ends the job before any client is requested.
            if (dossiers == null || dossiers.Count == 0)
                return;

            mLogger.LogInfo($"Number of dossiers to update: {dossiers.Count}");

            using (var helper = StiplyClientHelper.get_Instance(mEnv))
            {
                foreach (var item in dossiers)
                {
                    var dossier = item;
                    // Each dossier gets its own client for its connection, disposed after that
                    // dossier.
                    using (var client = helper.GetClient(dossier.ConnectionId, false))
                    {
                        mLogger.LogInfo($"Updating dossier: {Tools.FormatHumanID(Conversions.ToString(dossier.ExternalKey))}");
                        try
                        {
                            var stiplyClient = client;
                            // The dossier is passed by ref, so the update call may replace it; the
                            // log line below reads ExternalKey from whatever it holds afterwards.
                            var update = helper.UpdateDossier(ref stiplyClient, ref dossier);
                            mLogger.LogInfo($"Dossier update: {update.NewStatus} for request {Tools.FormatHumanID(Conversions.ToString(dossier.ExternalKey))}");
                        }
                        catch (Exception exc)
                        {
                            var msg = $"Error updating dossier for {Tools.FormatHumanID(Conversions.ToString(dossier.ExternalKey))}";
                            mLogger.LogError(msg, ref exc);
                        }
                    }
                }
            }
        }
    }
}
