using System;
using System.Diagnostics;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    public class AbortConditionMonitorTriggeredEventArgs : EventArgs
    {
        /// <summary>
        /// true: the condition has become met; false: it was reset.
        /// </summary>
        public bool ConditionIsMet { get; private set; }
        public string SourceFriendlyName { get; private set; }
        public string SourceMonitoringConditions { get; private set; }

        public AbortConditionMonitorTriggeredEventArgs(bool conditionIsMet, AbortConditionMonitor source)
        {
            ConditionIsMet = conditionIsMet;
            SourceFriendlyName = source.FriendlyName;
            SourceMonitoringConditions = source.MonitoringConditions;
        }
    }

    /// <summary>
    /// One abort condition: takes a measure on each pass, is met while the measure breaks its
    /// limit, and ends the monitoring once it has stayed met for its timespan.
    /// </summary>
    public abstract class AbortConditionMonitor
    {
        private DateTime metSince;

        protected AbortConditionMonitor(string friendlyName, string monitoringConditions, TimeSpan timespan)
        {
            FriendlyName = friendlyName;
            MonitoringConditions = monitoringConditions;
            Timespan = timespan;
        }

        public string FriendlyName { get; private set; }
        public string MonitoringConditions { get; private set; }
        /// <summary>
        /// How long the condition has to stay met to end the monitoring.
        /// </summary>
        public TimeSpan Timespan { get; private set; }
        public bool IsMet { get; private set; }

        /// <summary>
        /// Whether the process breaks the limit now.
        /// </summary>
        protected abstract bool BreaksLimit(Process process);

        /// <summary>
        /// Takes a measure; returns true when the condition became met or was reset by it.
        /// </summary>
        public bool Check(Process process)
        {
            bool met = BreaksLimit(process);
            if (met == IsMet)
            {
                return false;
            }
            IsMet = met;
            metSince = DateTime.Now;
            return true;
        }

        public bool EndsMonitoring
        {
            get { return IsMet && DateTime.Now - metSince >= Timespan; }
        }
    }
}
