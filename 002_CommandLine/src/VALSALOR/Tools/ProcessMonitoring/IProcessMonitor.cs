using System;
using System.Collections.Generic;
using System.Diagnostics;
using VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring;
using VALSALOR.Tools.ProcessMonitoring.Configuration;
using VALSALOR.Tools.ProcessMonitoring.ProcessLocation;
using VALSALOR.Tools.ProcessMonitoring.Results;

namespace VALSALOR.Tools.ProcessMonitoring
{
    public interface IProcessMonitor
    {
        event EventHandler<SearchingForProcessEventArgs> SearchingForProcess;
        event EventHandler<ProcessLocatedEventArgs> ProcessLocated;
        event EventHandler<AbortConditionMonitorTriggeredEventArgs> AbortConditionMonitorTriggered;
        event EventHandler<ProcessMonitoringStartedEventArgs> ProcessMonitoringStarted;
        event EventHandler<ProcessMonitoringLoopEventArgs> ProcessMonitoringLoop;
        event EventHandler<KillingProcessEventArgs> KillingProcess;

        /// <summary>
        /// The monitored process, null before it is located.
        /// </summary>
        Process MonitoredProcessInfo { get; }
        /// <summary>
        /// A line for each active abort condition.
        /// </summary>
        IEnumerable<string> MonitorConditionsInfo { get; }

        ProcessMonitoringResults Run(MonitoringSettings settings);
    }

    public class ProcessMonitoringStartedEventArgs : EventArgs
    {
    }

    /// <summary>
    /// Raised on each pass of the monitoring loop; the handler may ask to end the monitoring or to kill the process.
    /// </summary>
    public class ProcessMonitoringLoopEventArgs : EventArgs
    {
        public bool CancelMonitoring { get; set; }
        public bool KillMonitoredProcess { get; set; }
    }

    public class KillingProcessEventArgs : EventArgs
    {
        public bool SimulateKilling { get; private set; }
        public Process Process { get; private set; }
        public bool IncludingChildProcesses { get; private set; }

        public KillingProcessEventArgs(bool simulateKilling, Process process, bool includingChildProcesses)
        {
            SimulateKilling = simulateKilling;
            Process = process;
            IncludingChildProcesses = includingChildProcesses;
        }
    }
}
