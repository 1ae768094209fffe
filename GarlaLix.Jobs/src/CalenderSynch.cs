/*
 * Runs the Office 365 calendar synchronisation, sending items, receiving items or both, depending
 * on two flags set by the constructors. The start routine picks a logging mode from the flags and
 * checks the disabled setting and license on scheduled runs only. It then checks the calendar
 * connection settings and creates the shared context. Next it runs the category synchronisation at
 * most once an hour, based on the timestamp that synchronisation stores. After that it runs the
 * send step and then the receive step, each guarded so that one failure is logged without stopping
 * the other.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Exact.Core;
using Microsoft.VisualBasic.CompilerServices;
using static GarlaLix.General.Infra.Logger;
using static GarlaLix.General.Infra.TokenStore;
using static GarlaLix.General.LicenseHelper;
using static GarlaLix.General.Settings;
using Environment = Exact.Core.Environment;

namespace GarlaLix.Jobs
{
    public class CalenderSynch : ProcessBase
    {
        private General.Infra.Logger mLogging;
        private General.Infra.O365Context mContext;
        /// <summary>
        /// Send and receive flags; both default to true and are fixed by the chosen constructor.
        /// </summary>
        private bool IsSend;
        private bool IsReceive;

        public CalenderSynch()
        {
            IsSend = true;
            IsReceive = true;
        }

        public CalenderSynch(bool IsSend, bool IsReceive)
        {
            this.IsSend = true;
            this.IsReceive = true;

            this.IsSend = IsSend;
            this.IsReceive = IsReceive;
        }

        public CalenderSynch(ref Environment env, bool IsSend, bool IsReceive) : base(env)
        {
            this.IsSend = true;
            this.IsReceive = true;

            this.IsSend = IsSend;
            this.IsReceive = IsReceive;
        }

        public CalenderSynch(ref Environment env) : base(env)
        {
            IsSend = true;
            IsReceive = true;
        }

        public override void OnStartProcess()
        {
            Interal_OnStart(false);
        }

        /// <summary>
        /// Manual entry point: skips the disabled and license checks and returns the logger's
        /// collected messages; ForSpecificUser is passed through to the services, with 0 as the
        /// default.
        /// </summary>
        public List<string> OnStartProcessASPX(int ForSpecificUser = 0)
        {
            Interal_OnStart(true, ForSpecificUser);
            return mLogging.GetMessages();
        }

        private void Interal_OnStart(bool ManualStart, int ForSpecificUser = 0)
        {
            Modes modeForLogging;
            // The flags map to a logging mode; with both false the run ends before a logger is
            // created.
            if (IsSend == true && IsReceive == true)
            {
                modeForLogging = Modes.CalenderAll;
            }
            else if (IsSend == true && IsReceive == false)
            {
                modeForLogging = Modes.CalenderSend;
            }
            else if (IsSend == false && IsReceive == true)
            {
                modeForLogging = Modes.CalenderReceive;
            }
            else
            {
                return; // Nothing to do, so exit
            }

            // Each by-ref call gets a fresh copy of base.env, because the callee may replace the
            // local.
            Environment env = base.env;
            mLogging = new General.Infra.Logger(ref env, !ManualStart, modeForLogging);
            if (!ManualStart)
            {
                env = base.env;
                if (SolutionDisabled_Calendar(ref env))
                {
                    mLogging.LogInfo("Synch of calendar is disabled.");
                    return;
                }
                env = base.env;
                if (!HasValidLicense(ref env))
                {
                    mLogging.LogError("No valid license for synch of calendar.");
                    return;
                }
            }

            env = base.env;
            var conn = base.conn;
            var query = new General.Queries.ConnectionQuery(ref env, ref conn);
            var _ConnectionInfo = query.GetConnectionInfoCalendar();
            if (string.IsNullOrWhiteSpace(_ConnectionInfo.ClientId) || string.IsNullOrWhiteSpace(_ConnectionInfo.ClientSecret) || string.IsNullOrWhiteSpace(_ConnectionInfo.TenantId))
            {
                mLogging.LogError("Missing: Office 365 connection info for calendar");
                return;
            }

            // If creating the context fails, for example when no auth token is obtained, the run
            // ends after logging the error.
            try
            {
                mContext = General.Infra.O365Context.Create(ref env, ref conn, false);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                mLogging.LogError("Error retreiving auth token for calendar", ref ex);
                ProjectData.ClearProjectError();
                return;
            }

            // Runs categories when the stored last category sync is at or before one hour ago; an
            // unset value defaults to a year ago, so it runs. Example: last sync at 10:00 and now
            // 11:30 gives 10:00 <= 10:30, so it runs; at 10:45 it would not.
            if (Operators.ConditionalCompareObjectLessEqual(RuntimeHelpers.GetObjectValue(base.env.get_Setting(SettingType.General, "GarlaLixLastCatSynch", DateTime.Now.AddYears(-1))), DateTime.Now.AddHours(-1D), false))
            {
                env = base.env;
                var calendarSynch = new CalenderCategorySynch(ref env);
                // The category process builds its own logger and context; in a manual run its
                // returned messages are not added to this run's list.
                if (ManualStart)
                    calendarSynch.OnStartProcessASPX(ForSpecificUser);
                else
                    calendarSynch.OnStartProcess();
            }

            // Send runs before receive when both are enabled.
            if (IsSend == true)
                AgendaSend(ForSpecificUser);

            if (IsReceive == true)
                AgendaRead(ForSpecificUser);
        }

        private void AgendaSend(int ForSpecificUser = 0)
        {
            try
            {
                var CalenderService = new General.Infra.CalendarService(ref mContext, ref mLogging);
                CalenderService.SendCalenderItems(ForSpecificUser);
            }
            catch (Exception ex)
            {
                // Service errors are recorded in the VB runtime error state, logged and cleared,
                // so the receive step still runs.
                ProjectData.SetProjectError(ex);
                mLogging.LogError("Error sending items", ref ex);
                ProjectData.ClearProjectError();
            }
        }

        private void AgendaRead(int ForSpecificUser = 0)
        {
            try
            {
                var CalenderService = new General.Infra.CalendarService(ref mContext, ref mLogging);
                CalenderService.ReceiveCalenderItems(ForSpecificUser);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                mLogging.LogError("Error reading agenda items", ref ex);
                ProjectData.ClearProjectError();
            }
        }
    }
}
