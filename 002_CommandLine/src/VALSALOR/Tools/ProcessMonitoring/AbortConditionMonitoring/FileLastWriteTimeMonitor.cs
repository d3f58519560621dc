/*
 * Keeps the watched files' last write times from pass to pass and breaks the limit while no file
 * was added or rewritten since the previous pass. The base class then ends monitoring once that
 * holds for the rule's timespan.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    /// <summary>
    /// Met while none of the watched files has been written since the pass before.
    /// </summary>
    public class FileLastWriteTimeMonitor : WatchedFilesMonitor
    {
        private Dictionary<string, DateTime> lastWriteTimes;

        public FileLastWriteTimeMonitor(LastModifiedDateRule rule, bool includingExistingFiles)
            : base("File last write time", string.Format("no file {0} written for {1} s", rule, rule.TriggerData.TotalSeconds), rule.TriggerData, rule, includingExistingFiles)
        {
            // Taken at construction so that the first pass compares against the files as they were
            // then.
            lastWriteTimes = LastWriteTimes();
        }

        protected override bool BreaksLimit(Process process)
        {
            Dictionary<string, DateTime> now = LastWriteTimes();
            // A new file has no earlier entry and counts as a change. Removed files are not
            // checked, and with no files All is true.
            bool unchanged = now.All(f => lastWriteTimes.TryGetValue(f.Key, out DateTime before) && before == f.Value);
            lastWriteTimes = now;
            return unchanged;
        }

        private Dictionary<string, DateTime> LastWriteTimes()
        {
            return WatchedFiles().ToDictionary(f => f, File.GetLastWriteTimeUtc);
        }
    }
}
