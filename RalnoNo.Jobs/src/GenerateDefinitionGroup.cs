/*
 * Process job that reads the HID option and requires it to parse to a number greater than zero. It
 * passes that number to GenerateBackground.GenerateDefinitionGroupInBackground. Missing or invalid
 * values and any exception are logged as errors under this job's name and are not rethrown.
 */
using Exact.Core;
using Microsoft.VisualBasic.CompilerServices;
using System;

namespace RalnoNo.Jobs
{
    public class GenerateDefinitionGroup : ProcessBase
    {
        public GenerateDefinitionGroup()
        {
        }

        public override void OnStartProcess()
        {
            try
            {
                string commandLineOption = Exact.Core.Tools.GetCommandLineOption(base.env.ProcessCommand, "HID");
                object number = base.env.ParseNumber(commandLineOption);
                if (number == null)
                {
                    base.env.LogProcess("RalnoNo.Jobs.GenerateDefinitionGroup", ProcessLogTypes.Error, "Missing parameter: HID");
                }
                else if (!Conversions.ToBoolean(Operators.CompareObjectGreater(number, 0, false)))
                {
                    base.env.LogProcess("RalnoNo.Jobs.GenerateDefinitionGroup", ProcessLogTypes.Error, "Invalid parameter: HID");
                }
                else
                {
                    // The environment is passed by ref through a local variable, so anything the
                    // constructor assigns to it changes only the local, not base.env.
                    Exact.Core.Environment environment = base.env;
                    new RalnoNo.Merge.GenerateBackground(ref environment).GenerateDefinitionGroupInBackground(Conversions.ToInteger(number));
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                base.env.LogProcess("RalnoNo.Jobs.GenerateDefinitionGroup", ProcessLogTypes.Error, ex.Message);
                ProjectData.ClearProjectError();
            }
        }
    }
}
