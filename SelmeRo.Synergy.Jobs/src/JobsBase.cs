/*
 * Base for jobs: both entry points, the scheduled OnStartProcess and StartJobManually, fill the
 * shared environment, connection and logger fields first, then run a license check and the
 * subclass's HandleProcess. Subclasses may rely on these fields only inside HandleProcess, since
 * they are unset until an entry point runs.
 */
using System;
using SelmeRo.Synergy.General;
using SelmeRo.Application;
using Exact.Core;
using Exact.Data;
using Microsoft.VisualBasic;
using SelmeRo.Models;

namespace SelmeRo.Synergy.Jobs
{
    public abstract class JobsBase : ProcessBase
    {
        protected Exact.Core.Environment mEnv;
        protected EDLConnection mConn;
        protected Logging mLogger;
        protected SelmeRo.Models.Settings mSettings;
        protected object mRequestID;
        protected StiplyClient mClient;

        internal abstract protected void HandleProcess();

        protected JobsBase() : base()
        {
            mLogger = null;
            mRequestID = null;
        }

        public void StartJobManually(ref EDLConnection pConn, ref Exact.Core.Environment pEnv, ref string messages, object RequestID)
        {
            mEnv = pEnv;
            mConn = pConn;
            mLogger = new Logging(ref mEnv, true);
            this.mRequestID = RequestID;
            mLogger.LogStart("Process handmatig - start");
            Internal_OnStartProcess();
            mLogger.LogEnd("Process handmatig - eind");
            // The manual run hands the collected log text back to the caller through messages.
            messages = mLogger.ToString();
        }

        public override void OnStartProcess()
        {
            mEnv = env;
            mConn = conn;
            mLogger = new Logging(ref mEnv);
            mLogger.LogStart("Process - start");
            Internal_OnStartProcess();
            mLogger.LogEnd("Process - eind");
        }

        private void Internal_OnStartProcess()
        {
            Exact.Web.UI.Controls.BCErrorMessages errors = null;
            if (!Validators.SelmeRoIsLicensed(ref mEnv, ref errors))
            {
                mLogger.LogError("You need a license in order to use this product. Please contact SymeNix at office@vendor.example");
                // Without a license, HandleProcess is never called.
                return;
            }

            // The helper instance is held in a using block around HandleProcess, so it is disposed
            // when the job ends, also on an exception.
            using (StiplyClientHelper.get_Instance(mEnv))
            {
                HandleProcess();
            }
        }
    }
}
