using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    /// <summary>
    /// The CPU time over the measure of the busiest thread, as a percent of one core.
    /// </summary>
    public class ThreadCpuCoreUsageMonitor : UsageMonitor
    {
        private Dictionary<int, TimeSpan> startProcessorTimes;

        public ThreadCpuCoreUsageMonitor(UsageTrigger trigger)
            : base("Thread CPU core usage", "CPU usage of a thread", "% of one core", UsageLimitKind.High, trigger)
        {
        }

        protected override void BeginMeasure(Process process)
        {
            startProcessorTimes = ProcessorTimes(process);
        }

        protected override double EndMeasure(Process process, TimeSpan elapsed)
        {
            return ProcessorTimes(process)
                .Select(t => (t.Value - startProcessorTimes.GetValueOrDefault(t.Key)).TotalMilliseconds)
                .DefaultIfEmpty(0).Max() / elapsed.TotalMilliseconds * 100;
        }

        /// <summary>
        /// Threads that have exited since the list was read are left out.
        /// </summary>
        private static Dictionary<int, TimeSpan> ProcessorTimes(Process process)
        {
            var times = new Dictionary<int, TimeSpan>();
            foreach (ProcessThread thread in process.Threads)
            {
                try
                {
                    times[thread.Id] = thread.TotalProcessorTime;
                }
                catch (InvalidOperationException)
                {
                }
            }
            return times;
        }
    }
}
