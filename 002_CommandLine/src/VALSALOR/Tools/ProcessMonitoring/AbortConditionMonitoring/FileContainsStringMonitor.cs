using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    /// <summary>
    /// Met once a watched file holds one of the texts, which ends the monitoring at once.
    /// </summary>
    public class FileContainsStringMonitor : WatchedFilesMonitor
    {
        private readonly IEnumerable<string> texts;

        public FileContainsStringMonitor(ContainingTextRule rule, bool includingExistingFiles)
            : base("File contains string", string.Format("a file {0} contains \"{1}\"", rule, string.Join("\" or \"", rule.TriggerData)), TimeSpan.Zero, rule, includingExistingFiles)
        {
            texts = rule.TriggerData;
        }

        protected override bool BreaksLimit(Process process)
        {
            return WatchedFiles().Any(f => texts.Any(File.ReadAllText(f).Contains));
        }
    }
}
