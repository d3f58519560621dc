using System;
using System.Diagnostics;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    /// <summary>
    /// Met once the process has run longer than the limit, which ends the monitoring at once.
    /// </summary>
    public class RuntimeLimitMonitor : AbortConditionMonitor
    {
        private readonly DateTime startTime;
        private readonly TimeSpan runtimeLimit;

        public RuntimeLimitMonitor(Process process, TimeSpan runtimeLimit)
            : base("Runtime limit", string.Format("runtime > {0} s", runtimeLimit.TotalSeconds), TimeSpan.Zero)
        {
            startTime = process.StartTime;
            this.runtimeLimit = runtimeLimit;
        }

        protected override bool BreaksLimit(Process process)
        {
            return DateTime.Now - startTime > runtimeLimit;
        }
    }
}
