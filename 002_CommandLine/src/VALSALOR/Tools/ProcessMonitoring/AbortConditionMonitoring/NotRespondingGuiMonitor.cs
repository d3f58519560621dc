/*
 * Breaks the limit whenever Process.Responding is false, so the base class ends monitoring once
 * the GUI has not responded for the given timespan.
 */
using System;
using System.Diagnostics;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    /// <summary>
    /// Met while the process's GUI does not respond.
    /// </summary>
    public class NotRespondingGuiMonitor : AbortConditionMonitor
    {
        public NotRespondingGuiMonitor(TimeSpan timespan)
            : base("GUI not responding", string.Format("GUI not responding > {0} s", timespan.TotalSeconds), timespan)
        {
        }

        protected override bool BreaksLimit(Process process)
        {
            return !process.Responding;
        }
    }
}
