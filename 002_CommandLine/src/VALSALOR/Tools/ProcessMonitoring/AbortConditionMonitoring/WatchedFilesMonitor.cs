using System;
using System.Collections.Generic;
using System.Linq;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring
{
    /// <summary>
    /// A condition on the files that match a rule's folder and mask.
    /// </summary>
    public abstract class WatchedFilesMonitor : AbortConditionMonitor
    {
        private readonly PathWithFileMask files;
        private readonly HashSet<string> existingFiles;

        protected WatchedFilesMonitor(string friendlyName, string monitoringConditions, TimeSpan timespan, PathWithFileMask files, bool includingExistingFiles)
            : base(friendlyName, monitoringConditions + (includingExistingFiles ? " (existing files too)" : " (new files)"), timespan)
        {
            this.files = files;
            existingFiles = includingExistingFiles ? new HashSet<string>() : new HashSet<string>(files.FindFiles());
        }

        /// <summary>
        /// The matching files, without those that existed when the monitoring began unless includingExistingFiles.
        /// </summary>
        protected IEnumerable<string> WatchedFiles()
        {
            return files.FindFiles().Where(f => !existingFiles.Contains(f));
        }
    }
}
