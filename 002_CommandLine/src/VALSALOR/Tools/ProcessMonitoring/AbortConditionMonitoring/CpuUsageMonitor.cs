/*
 * Measures the process's CPU share. BeginMeasure records total processor time, and EndMeasure
 * divides the CPU time used since then by the elapsed wall time and by the core count.
 */
using System;
using System.Diagnostics;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    /// <summary>
    /// The process's CPU time over the measure as a percent of the given cores.
    /// </summary>
    public class CpuUsageMonitor : UsageMonitor
    {
        private readonly int cores;
        private TimeSpan startProcessorTime;

        public CpuUsageMonitor(UsageLimitKind kind, UsageTrigger trigger, int cores)
            : base("CPU usage", "CPU usage", "% of " + cores + " cores", kind, trigger)
        {
            this.cores = cores;
        }

        protected override void BeginMeasure(Process process)
        {
            startProcessorTime = process.TotalProcessorTime;
        }

        protected override double EndMeasure(Process process, TimeSpan elapsed)
        {
            // For example, 2000 ms of CPU over 1000 ms on 4 cores gives 2000 / 1000 / 4 * 100 =
            // 50.
            return (process.TotalProcessorTime - startProcessorTime).TotalMilliseconds / elapsed.TotalMilliseconds / cores * 100;
        }
    }
}
