/*
 * Locates the process, builds the abort condition monitors from the settings, and then checks the
 * process about five times a second. The checking stops when the process exits, when the loop
 * handler cancels or asks for a kill, or when a monitor says it ends the monitoring. Each pass
 * refreshes the process and lets every monitor check it in list order, raising
 * AbortConditionMonitorTriggered when a check reports something. Kills go through Kill, which
 * raises KillingProcess and then either kills the process or only records a simulated kill.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring;
using VALSALOR.Tools.ProcessMonitoring.Configuration;
using VALSALOR.Tools.ProcessMonitoring.ProcessLocation;
using VALSALOR.Tools.ProcessMonitoring.Results;

namespace VALSALOR.Tools.ProcessMonitoring
{
    /// <summary>
    /// Finds the process, watches it against the active abort conditions a few times a second,
    /// and kills it once one of them ends the monitoring.
    /// </summary>
    public class ProcessMonitor : IProcessMonitor
    {
        /// <summary>
        /// Rebuilt on each Run; its order is both the order in which the monitors are checked and
        /// the order of MonitorConditionsInfo.
        /// </summary>
        private readonly List<AbortConditionMonitor> monitors = new List<AbortConditionMonitor>();

        public event EventHandler<SearchingForProcessEventArgs> SearchingForProcess;
        public event EventHandler<ProcessLocatedEventArgs> ProcessLocated;
        public event EventHandler<AbortConditionMonitorTriggeredEventArgs> AbortConditionMonitorTriggered;
        public event EventHandler<ProcessMonitoringStartedEventArgs> ProcessMonitoringStarted;
        public event EventHandler<ProcessMonitoringLoopEventArgs> ProcessMonitoringLoop;
        public event EventHandler<KillingProcessEventArgs> KillingProcess;

        public Process MonitoredProcessInfo { get; private set; }

        public IEnumerable<string> MonitorConditionsInfo
        {
            // ToList hands out a copy, so clearing the list in a later Run leaves lines already
            // read unchanged.
            get { return monitors.Select(m => m.FriendlyName + ": " + m.MonitoringConditions).ToList(); }
        }

        public ProcessMonitoringResults Run(MonitoringSettings settings)
        {
            var results = new ProcessMonitoringResults();
            // Raised before Locate, which can block for up to waitForProcess while it polls for a
            // newly started process.
            SearchingForProcess?.Invoke(this, new SearchingForProcessEventArgs(settings.ProcessSpecification.waitForProcess));
            Process process = ProcessLocator.Locate(settings.ProcessSpecification);
            // Nothing is monitored and nothing is killed; MonitoredProcessInfo keeps whatever an
            // earlier Run set.
            if (process == null)
            {
                results.EndType = ProcessMonitoringEndType.ProcessNotFound;
                return results;
            }
            MonitoredProcessInfo = process;
            ProcessLocated?.Invoke(this, new ProcessLocatedEventArgs(process));

            TerminationTriggerRules rules = settings.TerminationTriggerRules;
            // Drops the conditions of an earlier Run on this instance.
            monitors.Clear();
            if (rules.runtimeLimit != TimeSpan.MinValue)
            {
                // Added first, so on each pass the runtime limit is checked before every other
                // condition and wins a tie on the same pass.
                monitors.Add(new RuntimeLimitMonitor(process, rules.runtimeLimit));
            }
            AddMonitors(rules);
            ProcessMonitoringStarted?.Invoke(this, new ProcessMonitoringStartedEventArgs());

            // If the process exits between passes, the run ends as ProcessExited without a kill.
            while (!process.HasExited)
            {
                var loopArgs = new ProcessMonitoringLoopEventArgs();
                ProcessMonitoringLoop?.Invoke(this, loopArgs);
                // Cancel is tested before kill, so a handler that sets both leaves the process
                // running.
                if (loopArgs.CancelMonitoring)
                {
                    results.EndType = ProcessMonitoringEndType.MonitoringCanceled;
                    return results;
                }
                if (loopArgs.KillMonitoredProcess)
                {
                    results.TerminateReason = "User";
                    return Kill(process, settings, results);
                }
                // Process caches values such as memory and processor times; Refresh lets this
                // pass's checks see current values.
                process.Refresh();
                foreach (AbortConditionMonitor monitor in monitors)
                {
                    // The triggered event is raised only when Check returns true, and it carries
                    // the monitor's IsMet.
                    if (monitor.Check(process))
                    {
                        AbortConditionMonitorTriggered?.Invoke(this, new AbortConditionMonitorTriggeredEventArgs(monitor.IsMet, monitor));
                    }
                    // Read after each monitor's own Check, even when Check returned false; the
                    // first monitor in list order that ends the monitoring gives the reason, and
                    // the monitors after it are not checked on that pass.
                    if (monitor.EndsMonitoring)
                    {
                        // For a one-second runtime limit this gives "Runtime limit [runtime > 1
                        // s]".
                        results.TerminateReason = string.Format("{0} [{1}]", monitor.FriendlyName, monitor.MonitoringConditions);
                        return Kill(process, settings, results);
                    }
                }
                // 200 ms between passes, plus the time the checks take.
                Thread.Sleep(200);
            }
            results.EndType = ProcessMonitoringEndType.ProcessExited;
            return results;
        }

        /// <summary>
        /// The usage, GUI and file conditions whose options were given.
        /// </summary>
        private void AddMonitors(TerminationTriggerRules rules)
        {
            CpuUsageRules cpu = rules.CpuUsage;
            // Cores of 0 or less takes Environment.ProcessorCount; a positive value is passed as
            // it is to each CPU usage monitor, but not to the thread core monitor.
            int cores = cpu.Cores > 0 ? cpu.Cores : Environment.ProcessorCount;
            AddIfGiven(cpu.HighPercent, t => new CpuUsageMonitor(UsageLimitKind.High, t, cores));
            AddIfGiven(cpu.LowPercent, t => new CpuUsageMonitor(UsageLimitKind.Low, t, cores));
            AddIfGiven(cpu.StaticPercentOffset, t => new CpuUsageMonitor(UsageLimitKind.Static, t, cores));
            AddIfGiven(cpu.ThreadCpuCoreHighPercent, t => new ThreadCpuCoreUsageMonitor(t));
            MemoryUsageRules memory = rules.MemoryUsage;
            AddIfGiven(memory.HighMb, t => new MemoryUsageMonitor(UsageLimitKind.High, t, memory.UsePrivateWorkingSet));
            AddIfGiven(memory.LowMb, t => new MemoryUsageMonitor(UsageLimitKind.Low, t, memory.UsePrivateWorkingSet));
            AddIfGiven(memory.StaticMbOffset, t => new MemoryUsageMonitor(UsageLimitKind.Static, t, memory.UsePrivateWorkingSet));
            if (rules.noRespondingGuiTimespan != TimeSpan.MinValue)
            {
                monitors.Add(new NotRespondingGuiMonitor(rules.noRespondingGuiTimespan));
            }
            FileMonitoringRules files = rules.FileMonitoring;
            // The last-write rule needs both a mask and a timespan; the text rule below needs only
            // a mask, so it is added even with an empty list of texts.
            if (files.LastModifiedDateChanges.FileMask != string.Empty && files.LastModifiedDateChanges.TriggerData != TimeSpan.MinValue)
            {
                monitors.Add(new FileLastWriteTimeMonitor(files.LastModifiedDateChanges, files.IncludingExistingFiles));
            }
            if (files.ContainingText.FileMask != string.Empty)
            {
                monitors.Add(new FileContainsStringMonitor(files.ContainingText, files.IncludingExistingFiles));
            }
        }

        /// <summary>
        /// Units of -1 or a MinValue timespan: the option was not given.
        /// </summary>
        private void AddIfGiven(UsageTrigger trigger, Func<UsageTrigger, AbortConditionMonitor> create)
        {
            // Both the limit and the timespan must be given; averagingTimespan is not checked here
            // and is passed on as it is.
            if (trigger.units != -1 && trigger.timespan != TimeSpan.MinValue)
            {
                monitors.Add(create(trigger));
            }
        }

        /// <summary>
        /// Kills the process, with its child processes when killChildProcesses is set, or leaves it
        /// alive when simulateProcessTermination is set.
        /// </summary>
        private ProcessMonitoringResults Kill(Process process, MonitoringSettings settings, ProcessMonitoringResults results)
        {
            // Also raised for a simulated kill; SimulateKilling tells handlers which case it is.
            KillingProcess?.Invoke(this, new KillingProcessEventArgs(settings.simulateProcessTermination, process, settings.killChildProcesses));
            if (settings.simulateProcessTermination)
            {
                results.EndType = ProcessMonitoringEndType.ProcessKillingSimulated;
                return results;
            }
            // Passing true to Process.Kill ends the whole process tree, not only this process.
            process.Kill(settings.killChildProcesses);
            // Waits at most 5 seconds; the end type is ProcessKilled whether or not the exit is
            // seen in that time.
            process.WaitForExit(5000);
            results.EndType = ProcessMonitoringEndType.ProcessKilled;
            return results;
        }
    }
}
