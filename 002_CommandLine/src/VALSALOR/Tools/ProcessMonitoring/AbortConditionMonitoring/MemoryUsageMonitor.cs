/*
 * Averages the process's working set or private memory over the samples of one measure and reports
 * it in megabytes.
 */
using System;
using System.Diagnostics;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    /// <summary>
    /// The average in megabytes over the measure of the working set, or of the private memory.
    /// </summary>
    public class MemoryUsageMonitor : UsageMonitor
    {
        private readonly bool usePrivateWorkingSet;
        private double sum;
        private int count;

        public MemoryUsageMonitor(UsageLimitKind kind, UsageTrigger trigger, bool usePrivateWorkingSet)
            : base("Memory usage", usePrivateWorkingSet ? "private memory" : "working set", "MB", kind, trigger)
        {
            this.usePrivateWorkingSet = usePrivateWorkingSet;
        }

        protected override void BeginMeasure(Process process)
        {
            // Reset here because the base class calls BeginMeasure at the start of every measure.
            sum = 0;
            count = 0;
        }

        protected override void Sample(Process process)
        {
            sum += usePrivateWorkingSet ? process.PrivateMemorySize64 : process.WorkingSet64;
            count++;
        }

        protected override double EndMeasure(Process process, TimeSpan elapsed)
        {
            // Sample runs before EndMeasure on the same pass, so count is at least 1. For example,
            // samples of 100 MB and 300 MB give 200.
            return sum / count / (1024 * 1024);
        }
    }
}
