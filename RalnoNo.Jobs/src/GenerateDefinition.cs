/*
 * Runs as a process job: reads the HID option from the process command and checks that it is a
 * number above zero. A valid HID goes to GenerateBackground.GenerateDefinitionInBackground. A
 * missing or invalid HID, or any exception, is logged as an error under this job's name and is not
 * rethrown.
 */
using Exact.Core;
using RalnoNo.Merge;
using Microsoft.VisualBasic.CompilerServices;
using System;

namespace RalnoNo.Jobs
{
    public class GenerateDefinition : ProcessBase
    {
        public GenerateDefinition()
        {
        }

        public override void OnStartProcess()
        {
            try
            {
                string commandLineOption = Exact.Core.Tools.GetCommandLineOption(base.env.ProcessCommand, "HID");
                object number = base.env.ParseNumber(commandLineOption);
                // A null parse result is logged as a missing HID. A value of zero or below, e.g.
                // HID=0, fails the late-bound greater-than-zero test and is logged as invalid.
                if (number == null)
                {
                    base.env.LogProcess("RalnoNo.Jobs.GenerateDefinition", ProcessLogTypes.Error, "Missing parameter: HID");
                }
                else if (!Conversions.ToBoolean(Operators.CompareObjectGreater(number, 0, false)))
                {
                    base.env.LogProcess("RalnoNo.Jobs.GenerateDefinition", ProcessLogTypes.Error, "Invalid parameter: HID");
                }
                else
                {
                    Exact.Core.Environment environment = base.env;
                    new GenerateBackground(ref environment).GenerateDefinitionInBackground(Conversions.ToInteger(number));
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                base.env.LogProcess("RalnoNo.Jobs.GenerateDefinition", ProcessLogTypes.Error, ex.Message);
                ProjectData.ClearProjectError();
            }
        }
    }
}
