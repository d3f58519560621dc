/*
 * Turns the parsed command-line options into a new MonitoringSettings object in one static call.
 * Identifiers are copied as-is, and the integer limits become TimeSpans only when they are
 * positive. The threshold and file options come from the derived properties of
 * CommandlineArguments, so their "not given" markers (-1 units and TimeSpan.MinValue timeouts)
 * pass through unchanged rather than being filtered here.
 */
using System;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring
{
    public class ConfigurationFactory
    {
        /// <summary>
        /// New settings are created on each call. Nothing here checks option combinations, such as
        /// both an ID and a name being given.
        /// </summary>
        public static MonitoringSettings BuildConfiguration(CommandlineArguments clArgs)
        {
            var mSettings = new MonitoringSettings();
            var procSpec = mSettings.ProcessSpecification;
            // The values -1, 0 and positive IDs are all copied without special-casing.
            procSpec.parentProcessId = clArgs.parentProcessId;
            procSpec.ProcessId = clArgs.processId;
            procSpec.ProcessName = clArgs.processName;
            // Only positive waits are applied; 0 or a negative value leaves the MonitoringSettings
            // default in place.
            if (clArgs.waitForProcess > 0) procSpec.waitForProcess = TimeSpan.FromMilliseconds(clArgs.waitForProcess);
            var termTrigger = mSettings.TerminationTriggerRules;
            // The same positive-only rule applies here and to noRespondingGuiSeconds, with seconds
            // converted via TimeSpan.FromSeconds.
            if (clArgs.runtimeLimitSeconds > 0) termTrigger.runtimeLimit = TimeSpan.FromSeconds(clArgs.runtimeLimitSeconds);
            if (clArgs.noRespondingGuiSeconds > 0)
                termTrigger.noRespondingGuiTimespan = TimeSpan.FromSeconds(clArgs.noRespondingGuiSeconds);

            termTrigger.CpuUsage.Cores = clArgs.cpuCores;
            // Each trigger receives its units, timeout and averaging window. An omitted option
            // arrives as -1 units and a TimeSpan.MinValue timeout instead of being skipped.
            termTrigger.CpuUsage.HighPercent.units = clArgs.cpuUsageHighPercent;
            termTrigger.CpuUsage.HighPercent.timespan = clArgs.cpuUsageHighTimespan;
            termTrigger.CpuUsage.HighPercent.averagingTimespan = clArgs.cpuUsageHighAveragingTimespan;
            termTrigger.CpuUsage.LowPercent.units = clArgs.cpuUsageLowPercent;
            termTrigger.CpuUsage.LowPercent.timespan = clArgs.cpuUsageLowTimespan;
            termTrigger.CpuUsage.LowPercent.averagingTimespan = clArgs.cpuUsageLowAveragingTimespan;
            termTrigger.CpuUsage.StaticPercentOffset.units = clArgs.cpuUsageStaticPercentOffset;
            termTrigger.CpuUsage.StaticPercentOffset.timespan = clArgs.cpuUsageStaticTimespan;
            termTrigger.CpuUsage.StaticPercentOffset.averagingTimespan = clArgs.cpuUsageStaticAveragingTimespan;
            termTrigger.CpuUsage.ThreadCpuCoreHighPercent.units = clArgs.threadCpuCoreUsagePercent;
            termTrigger.CpuUsage.ThreadCpuCoreHighPercent.timespan = clArgs.threadCpuCoreUsageTimespan;
            termTrigger.CpuUsage.ThreadCpuCoreHighPercent.averagingTimespan = clArgs.threadCpuCoreUsageAveragingTimespan;

            termTrigger.MemoryUsage.UsePrivateWorkingSet = clArgs.memoryUsePrivateWorkingSet;
            termTrigger.MemoryUsage.HighMb.units = clArgs.memoryUsageHighMegabytes;
            termTrigger.MemoryUsage.HighMb.timespan = clArgs.memoryUsageHighTimespan;
            termTrigger.MemoryUsage.HighMb.averagingTimespan = clArgs.memoryUsageHighAveragingTimespan;
            termTrigger.MemoryUsage.LowMb.units = clArgs.memoryUsageLowMegabytes;
            termTrigger.MemoryUsage.LowMb.timespan = clArgs.memoryUsageLowTimespan;
            termTrigger.MemoryUsage.LowMb.averagingTimespan = clArgs.memoryUsageLowAveragingTimespan;
            termTrigger.MemoryUsage.StaticMbOffset.units = clArgs.memoryUsageStaticMegabytesOffset;
            termTrigger.MemoryUsage.StaticMbOffset.timespan = clArgs.memoryUsageStaticTimespan;
            termTrigger.MemoryUsage.StaticMbOffset.averagingTimespan = clArgs.memoryUsageStaticAveragingTimespan;

            termTrigger.FileMonitoring.IncludingExistingFiles = clArgs.monitorExistingFiles;
            // The filemask is empty when the option lacks a semicolon, and the timeout is
            // TimeSpan.MinValue when the second part is missing.
            termTrigger.FileMonitoring.LastModifiedDateChanges.SetPathWithFileMask(clArgs.fileModifyDateStaticFilemask);
            termTrigger.FileMonitoring.LastModifiedDateChanges.TriggerData = clArgs.fileModifyDateStaticTimespan;
            termTrigger.FileMonitoring.ContainingText.SetPathWithFileMask(clArgs.fileContainsStringFilemask);
            // This receives the unescaped search strings, or an empty list when the option has no
            // semicolon.
            termTrigger.FileMonitoring.ContainingText.TriggerData = clArgs.fileContainsStringStrings;

            // Both flags are copied directly; omitted switches arrive as false.
            mSettings.killChildProcesses = clArgs.killChildProcesses;
            mSettings.simulateProcessTermination = clArgs.simulateTermination;
            return mSettings;
        }
    }
}
