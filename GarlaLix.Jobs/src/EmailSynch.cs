/*
 * Reads e-mail from Office 365 for the configured users and folders, as a scheduled process or as
 * a manual run that returns the logged messages. The start routine checks the e-mail disabled
 * setting and license on scheduled runs only. It then checks the e-mail connection settings,
 * creates the Office 365 context and hands off to the read step. That step builds the e-mail
 * service, loads the users and the active folder settings, receives items and saves the users
 * back.
 */
using System;
using System.Collections.Generic;
using Exact.Core;
using Microsoft.VisualBasic.CompilerServices;
using static GarlaLix.General.Settings;
using Environment = Exact.Core.Environment;

namespace GarlaLix.Jobs
{

    public class EmailSynch : ProcessBase
    {
        private General.Infra.Logger mLogging;
        private General.Infra.O365Context mContext;

        public EmailSynch()
        {
        }

        public EmailSynch(ref Environment env) : base(env)
        {
        }

        public override void OnStartProcess()
        {
            Interal_OnStart(false);
        }

        /// <summary>
        /// Manual entry point: skips the disabled and license checks and returns the logger's
        /// collected messages.
        /// </summary>
        public List<string> OnStartProces(ref Environment env)
        {
            Interal_OnStart(true);
            return mLogging.GetMessages();
        }

        private void Interal_OnStart(bool ManualStart)
        {
            Environment env = base.env;
            mLogging = new General.Infra.Logger(ref env, !ManualStart, General.Infra.Logger.Modes.Email);
            if (!ManualStart)
            {
                env = base.env;
                if (SolutionDisabled_Email(ref env))
                {
                    mLogging.LogInfo("Synch of e-mail is disabled.");
                    return;
                }
                env = base.env;
                if (!General.LicenseHelper.HasValidLicense(ref env))
                {
                    mLogging.LogError("No valid license for synch of e-mail.");
                    return;
                }
            }

            env = base.env;
            var conn = base.conn;
            var query = new General.Queries.ConnectionQuery(ref env, ref conn);
            var _ConnectionInfo = query.GetConnectionInfoEmail();
            if (string.IsNullOrWhiteSpace(_ConnectionInfo.ClientId) || string.IsNullOrWhiteSpace(_ConnectionInfo.ClientSecret) || string.IsNullOrWhiteSpace(_ConnectionInfo.TenantId))
            {
                mLogging.LogError("Missing: Office 365 connection info for e-mail");
                return;
            }

            try
            {
                // Created with true here, where the calendar processes pass false; if creation
                // fails, the run ends after logging.
                mContext = General.Infra.O365Context.Create(ref env, ref conn, true);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                mLogging.LogError("Error retreiving auth token for e-mail", ref ex);
                ProjectData.ClearProjectError();
                return;
            }

            EmailRead();
        }

        private void EmailRead()
        {
            try
            {
                // Any stored value other than 0 enables sending, so 1 gives true; when the setting
                // is unset, the default 0 gives false.
                bool SendEnabled = Operators.ConditionalCompareObjectNotEqual(base.env.get_Setting(SettingType.General, "GarlaLixEmailOutEnabled", 0), 0, false);
                var EmailService = new General.Infra.EmailService(ref mContext, ref mLogging, SendEnabled);

                // The queries use the environment and connection held by the context rather than
                // the base ones.
                Environment env = mContext.Env;
                var conn = mContext.Conn;
                var UserQuery = new General.Queries.UserQuery(ref env, ref conn);

                var users = UserQuery.GetUsersForEmail(0);
                // An empty user list or an empty folder list ends the step with an info message
                // rather than an error.
                if (users is null || users.Count == 0)
                {
                    mLogging.LogInfo("No users found to synch e-mail for.");
                    return;
                }

                var MailSettingsQuery = new General.Queries.MailSettingsQuery(ref env, ref conn);

                var settings = MailSettingsQuery.GetMailSettings(true);
                if (settings is null || settings.Count == 0)
                {
                    mLogging.LogInfo("No (active) folders to synch e-mail for.");
                    return;
                }

                EmailService.ReceiveEmailItems(ref users, ref settings);
                // Users are saved only after ReceiveEmailItems returns, so any changes it made to
                // the list through the ref are persisted; if it throws, nothing is saved.
                UserQuery.SaveUsersForEmail(ref users);
            }
            catch (Exception ex)
            {
                // The exception is logged and cleared, so a failure here never escapes the
                // process.
                ProjectData.SetProjectError(ex);
                mLogging.LogError("Error reading e-mail items", ref ex);
                ProjectData.ClearProjectError();
            }
        }
    }
}
