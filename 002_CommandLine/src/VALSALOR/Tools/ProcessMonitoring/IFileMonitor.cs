using System;
using System.Collections.Generic;

namespace VALSALOR.Tools.ProcessMonitoring
{
    /// <summary>
    /// Tails a text file: reports the lines added to it.
    /// </summary>
    public interface IFileMonitor : IDisposable
    {
        event EventHandler<FileMonitoringEventArgs> FileMonitoringEvent;

        /// <summary>
        /// includingExistingContent: the content that the file already holds is reported too.
        /// forceSeconds: the file is also read every so many seconds, whatever a watcher sees (0: on changes only).
        /// </summary>
        void StartMonitoring(bool includingExistingContent, int forceSeconds);
        void StopMonitoring();
    }

    public enum FileMonitoringEventKind
    {
        WaitingForFile,
        WaitingForFileCanceled,
        MonitoringStarted,
        NewContent,
        Failure,
        MonitoringStopped
    }

    public class FileMonitoringEventArgs : EventArgs
    {
        public FileMonitoringEventKind EventKind { get; private set; }
        public string FilePath { get; private set; }
        public IEnumerable<string> AddedLines { get; private set; }
        public string FailureMessage { get; private set; }

        public FileMonitoringEventArgs(FileMonitoringEventKind eventKind, string filePath, IEnumerable<string> addedLines = null, string failureMessage = null)
        {
            EventKind = eventKind;
            FilePath = filePath;
            AddedLines = addedLines ?? new string[0];
            FailureMessage = failureMessage;
        }
    }
}
