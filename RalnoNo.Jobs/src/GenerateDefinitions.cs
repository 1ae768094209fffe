/*
 * Process job with no parameters that calls GenerateBackground.GenerateDefinitionsInBackground.
 * Any exception is caught and its message is logged as an error under this job's name rather than
 * rethrown.
 */
using Exact.Core;
using Microsoft.VisualBasic.CompilerServices;
using System;

namespace RalnoNo.Jobs
{
    public class GenerateDefinitions : ProcessBase
    {
        public GenerateDefinitions()
        {
        }

        public override void OnStartProcess()
        {
            try
            {
                Exact.Core.Environment environment = base.env;
                new RalnoNo.Merge.GenerateBackground(ref environment).GenerateDefinitionsInBackground();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                base.env.LogProcess("RalnoNo.Jobs.GenerateDefinitions", ProcessLogTypes.Error, ex.Message);
                ProjectData.ClearProjectError();
            }
        }
    }
}
