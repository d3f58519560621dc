using System;
using System.Collections.Generic;

namespace VALSALOR.Tools.ProcessMonitoring.Configuration
{
    /// <summary>
    /// Everything one monitoring run needs. Ids and units of -1 and TimeSpan.MinValue mean "not set".
    /// </summary>
    public class MonitoringSettings
    {
        public ProcessSpecification ProcessSpecification = new ProcessSpecification();
        public TerminationTriggerRules TerminationTriggerRules = new TerminationTriggerRules();
        public bool killChildProcesses;
        public bool simulateProcessTermination;
    }

    public class ProcessSpecification
    {
        /// <summary>
        /// 0 stands for ProcessMonitor's own parent, -1 for any parent.
        /// </summary>
        public int parentProcessId = -1;
        public int ProcessId = -1;
        public string ProcessName = string.Empty;
        /// <summary>
        /// MinValue: the process is already running; otherwise only a process started within this time is taken.
        /// </summary>
        public TimeSpan waitForProcess = TimeSpan.MinValue;
    }

    public class TerminationTriggerRules
    {
        public TimeSpan runtimeLimit = TimeSpan.MinValue;
        public TimeSpan noRespondingGuiTimespan = TimeSpan.MinValue;
        public CpuUsageRules CpuUsage = new CpuUsageRules();
        public MemoryUsageRules MemoryUsage = new MemoryUsageRules();
        public FileMonitoringRules FileMonitoring = new FileMonitoringRules();
    }

    /// <summary>
    /// A limit in units that has to be broken for timespan, each measure averaged over averagingTimespan.
    /// </summary>
    public class UsageTrigger
    {
        public double units = -1;
        public TimeSpan timespan = TimeSpan.MinValue;
        public TimeSpan averagingTimespan = TimeSpan.MinValue;
    }

    public class CpuUsageRules
    {
        /// <summary>
        /// 0: all of the machine's cores.
        /// </summary>
        public int Cores;
        public UsageTrigger HighPercent = new UsageTrigger();
        public UsageTrigger LowPercent = new UsageTrigger();
        public UsageTrigger StaticPercentOffset = new UsageTrigger();
        public UsageTrigger ThreadCpuCoreHighPercent = new UsageTrigger();
    }

    public class MemoryUsageRules
    {
        public bool UsePrivateWorkingSet;
        public UsageTrigger HighMb = new UsageTrigger();
        public UsageTrigger LowMb = new UsageTrigger();
        public UsageTrigger StaticMbOffset = new UsageTrigger();
    }

    public class FileMonitoringRules
    {
        public bool IncludingExistingFiles;
        public LastModifiedDateRule LastModifiedDateChanges = new LastModifiedDateRule();
        public ContainingTextRule ContainingText = new ContainingTextRule();
    }

    public class LastModifiedDateRule : PathWithFileMask
    {
        public TimeSpan TriggerData = TimeSpan.MinValue;
    }

    public class ContainingTextRule : PathWithFileMask
    {
        public IEnumerable<string> TriggerData = new List<string>();
    }
}
