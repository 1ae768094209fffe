/*
 * Synchronises calendar categories with Office 365 through the calendar service. It runs either as
 * a scheduled process or as a manual request that returns the logged messages. Both entry points
 * share one start routine that builds the logger and applies the disabled and license checks only
 * on scheduled runs. That routine then checks the calendar connection settings and creates the
 * Office 365 context before handling categories. The logger and context are kept in fields so the
 * category step can use them after start-up.
 */
using System;
using System.Collections.Generic;
using Exact.Core;
using Microsoft.VisualBasic.CompilerServices;
using Environment = Exact.Core.Environment;

namespace GarlaLix.Jobs
{

    public class CalenderCategorySynch : ProcessBase
    {
        private General.Infra.Logger mLogging;
        private General.Infra.O365Context mContext;

        public CalenderCategorySynch(ref Environment env) : base(env)
        {
        }

        public override void OnStartProcess()
        {
            Interal_OnStart(false);
        }

        public List<string> OnStartProcessASPX(int ForSpecificUser = 0)
        {
            // A manual run skips the disabled and license checks, and the messages the logger
            // collected during the run go back to the caller.
            Interal_OnStart(true, ForSpecificUser);
            return mLogging.GetMessages();
        }

        private void Interal_OnStart(bool ManualStart, int ForSpecificUser = 0)
        {
            Environment env = base.env;
            mLogging = new General.Infra.Logger(ref env, !ManualStart, General.Infra.Logger.Modes.CalenderCategory);
            if (!ManualStart)
            {
                // Each by-ref call gets a fresh copy of base.env, because the callee may replace
                // the local.
                env = base.env;
                if (General.Settings.SolutionDisabled_Calendar(ref env))
                    return;
                env = base.env;
                if (!General.LicenseHelper.HasValidLicense(ref env))
                {
                    return;
                }
            }
            env = base.env;
            var conn = base.conn;
            var ConnectionQuery = new General.Queries.ConnectionQuery(ref env, ref conn);
            var _ConnectionInfo = ConnectionQuery.GetConnectionInfoCalendar();
            // Client id, secret and tenant must all be non-blank; otherwise the run stops before
            // any context is created.
            if (string.IsNullOrWhiteSpace(_ConnectionInfo.ClientId) || string.IsNullOrWhiteSpace(_ConnectionInfo.ClientSecret) || string.IsNullOrWhiteSpace(_ConnectionInfo.TenantId))
            {
                mLogging.LogError("Missing: Office 365 connection info");
                return;
            }

            // The context holds the connection info and token for every service of this run.
            mContext = General.Infra.O365Context.Create(ref env, ref conn, false);

            AgendaCategory(ForSpecificUser);
        }

        private void AgendaCategory(int ForSpecificUser)
        {
            try
            {
                var CalendarService = new General.Infra.CalendarService(ref mContext, ref mLogging);
                CalendarService.HandleCategories(ForSpecificUser);
                // The timestamp is written only after HandleCategories returns without throwing,
                // so a failed run keeps the old value and the calendar process retries on its next
                // run.
                env.set_Setting(SettingType.General, "GarlaLixLastCatSynch", null, DateTime.Now);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                mLogging.LogError("Error updating categories", ref ex);
                ProjectData.ClearProjectError();
            }
        }
    }
}
