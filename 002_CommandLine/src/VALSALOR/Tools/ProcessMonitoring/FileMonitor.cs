/*
 * Tails one text file chosen by a folder-and-mask pattern and reports each complete line added to
 * it through FileMonitoringEvent. StartMonitoring looks for the file once and then starts a
 * background thread running Tail. That thread wakes when the changed event is set, either by the
 * FileSystemWatcher or by StopMonitoring, or when forceSeconds passes, and on each wake it reads
 * the bytes added since position. StopMonitoring joins the thread before it disposes the watcher,
 * and Dispose stops before it releases the event.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring
{
    /// <summary>
    /// Tails the first file that matches "folder/mask" ("folder/./mask": in any folder below),
    /// waiting for one while none matches. The file is read whenever a FileSystemWatcher sees a
    /// change, and every forceSeconds.
    /// </summary>
    public class FileMonitor : IFileMonitor
    {
        private readonly string pathWithMask;
        private readonly PathWithFileMask fileMask = new PathWithFileMask();
        /// <summary>
        /// Several Set calls before the next wait collapse into one wake, and nothing is lost
        /// because each read takes every byte added since the last one.
        /// </summary>
        private readonly AutoResetEvent changed = new AutoResetEvent(false);
        private FileSystemWatcher watcher;
        private Thread thread;
        private volatile bool stopping;
        private string filePath;
        /// <summary>
        /// Byte offset just after the last reported newline; each read begins here.
        /// </summary>
        private long position;

        public event EventHandler<FileMonitoringEventArgs> FileMonitoringEvent;

        public FileMonitor(string pathWithMask)
        {
            this.pathWithMask = pathWithMask;
            fileMask.SetPathWithFileMask(pathWithMask);
        }

        public void StartMonitoring(bool includingExistingContent, int forceSeconds)
        {
            // The watcher is made only if the folder exists now; otherwise changes are noticed
            // only when the forceSeconds timeout runs out, and with forceSeconds 0 the thread
            // wakes only on StopMonitoring.
            if (Directory.Exists(fileMask.Path))
            {
                watcher = new FileSystemWatcher(fileMask.Path, fileMask.FileMask) { IncludeSubdirectories = fileMask.IncludingSubdirectories };
                watcher.Changed += (s, e) => changed.Set();
                watcher.Created += (s, e) => changed.Set();
                watcher.EnableRaisingEvents = true;
            }
            filePath = null;
            // A file found now is skipped to its current length unless existing content is wanted;
            // a file that appears later is found by Tail with FileFound(false) and so is read from
            // its start.
            if (!FileFound(!includingExistingContent))
            {
                Raise(FileMonitoringEventKind.WaitingForFile, pathWithMask);
            }
            stopping = false;
            thread = new Thread(() => Tail(forceSeconds)) { IsBackground = true };
            thread.Start();
        }

        public void StopMonitoring()
        {
            // Without a running thread a second StopMonitoring, or Dispose after StopMonitoring,
            // does nothing and raises no event.
            if (thread == null)
            {
                return;
            }
            stopping = true;
            // Wakes Tail so Join does not wait up to forceSeconds or forever; Tail makes one more
            // read before it sees stopping.
            changed.Set();
            thread.Join();
            thread = null;
            watcher?.Dispose();
            watcher = null;
            if (filePath == null)
            {
                Raise(FileMonitoringEventKind.WaitingForFileCanceled, pathWithMask);
            }
            else
            {
                Raise(FileMonitoringEventKind.MonitoringStopped, filePath);
            }
        }

        public void Dispose()
        {
            StopMonitoring();
            changed.Dispose();
        }

        /// <summary>
        /// Reads on each change and every forceSeconds, and once more when stopping.
        /// </summary>
        private void Tail(int forceSeconds)
        {
            while (!stopping)
            {
                // forceSeconds 5 waits at most 5000 ms; 0 or less waits for a change or a stop
                // only.
                changed.WaitOne(forceSeconds > 0 ? forceSeconds * 1000 : Timeout.Infinite);
                if (FileFound(false))
                {
                    ReadAddedLines();
                }
            }
        }

        /// <summary>
        /// Looks for the first matching file until one is found, and reports MonitoringStarted for it.
        /// skipExistingContent: the content it holds now is not reported.
        /// </summary>
        private bool FileFound(bool skipExistingContent)
        {
            if (filePath == null)
            {
                // FindFiles sorts ordinally, so the first name is taken; filePath then keeps that
                // file until StartMonitoring runs again, even if other files come to match.
                filePath = fileMask.FindFiles().FirstOrDefault();
                if (filePath == null)
                {
                    return false;
                }
                position = skipExistingContent ? new FileInfo(filePath).Length : 0;
                Raise(FileMonitoringEventKind.MonitoringStarted, filePath);
            }
            return true;
        }

        /// <summary>
        /// Reports the complete lines added since the last read; a shorter file is read from its start.
        /// </summary>
        private void ReadAddedLines()
        {
            try
            {
                byte[] added;
                using (var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                {
                    // A file shorter than position is read from its start: position 500 and length
                    // 120 reads all 120 bytes.
                    if (stream.Length < position)
                    {
                        position = 0;
                    }
                    stream.Position = position;
                    added = new byte[stream.Length - position];
                    stream.ReadExactly(added);
                }
                // Only complete lines are reported: for added bytes "a\nb\nc" end is 4, position
                // grows by 4, the lines are "a" and "b", and "c" is read again with the rest of
                // its line next time.
                int end = Array.LastIndexOf(added, (byte)'\n') + 1;
                if (end == 0)
                {
                    return;
                }
                position += end;
                // The last newline is cut before splitting, so no empty last line appears; TrimEnd
                // removes the carriage return of CRLF lines.
                string[] lines = Encoding.UTF8.GetString(added, 0, end - 1).Split('\n').Select(l => l.TrimEnd('\r')).ToArray();
                Raise(FileMonitoringEventKind.NewContent, filePath, lines);
            }
            catch (Exception ex)
            {
                // Position stays unchanged, so the next pass reads the same bytes again.
                Raise(FileMonitoringEventKind.Failure, filePath, null, ex.Message);
            }
        }

        private void Raise(FileMonitoringEventKind kind, string path, string[] addedLines = null, string failureMessage = null)
        {
            FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(kind, path, addedLines, failureMessage));
        }
    }
}
