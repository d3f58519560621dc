using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using VALSALOR.Tools.ProcessMonitoring.Configuration;

namespace VALSALOR.Tools.ProcessMonitoring.ProcessLocation
{
    public class SearchingForProcessEventArgs : EventArgs
    {
        /// <summary>
        /// TimeSpan.MinValue: only an already running process is searched.
        /// </summary>
        public TimeSpan WaitTime { get; private set; }

        public SearchingForProcessEventArgs(TimeSpan waitTime)
        {
            WaitTime = waitTime;
        }
    }

    public class ProcessLocatedEventArgs : EventArgs
    {
        public Process LocatedProcess { get; private set; }

        public ProcessLocatedEventArgs(Process locatedProcess)
        {
            LocatedProcess = locatedProcess;
        }
    }

    /// <summary>
    /// Finds the process that a ProcessSpecification describes.
    /// </summary>
    public static class ProcessLocator
    {
        /// <summary>
        /// By id: that process. By name: a running one, or with waitForProcess set the first one
        /// started within that time (those running before are ignored). With parentProcessId 0 or
        /// more it must also be a child of that parent (0: this program's own parent).
        /// Returns null when none is found.
        /// </summary>
        public static Process Locate(ProcessSpecification spec)
        {
            int parentId = spec.parentProcessId == 0 ? GetParentProcessId(Environment.ProcessId) : spec.parentProcessId;
            Func<Process, bool> matches = p => spec.parentProcessId < 0 || GetParentProcessId(p.Id) == parentId;
            if (spec.ProcessId >= 0)
            {
                try
                {
                    Process process = Process.GetProcessById(spec.ProcessId);
                    return matches(process) ? process : null;
                }
                catch (ArgumentException)
                {
                    return null;
                }
            }
            if (spec.waitForProcess == TimeSpan.MinValue)
            {
                return Process.GetProcessesByName(spec.ProcessName).FirstOrDefault(matches);
            }
            var runningBefore = Process.GetProcessesByName(spec.ProcessName).Select(p => p.Id).ToList();
            DateTime end = DateTime.Now + spec.waitForProcess;
            do
            {
                Process process = Process.GetProcessesByName(spec.ProcessName)
                    .FirstOrDefault(p => !runningBefore.Contains(p.Id) && matches(p));
                if (process != null)
                {
                    return process;
                }
                Thread.Sleep(50);
            } while (DateTime.Now < end);
            return null;
        }

        /// <summary>
        /// The parent's id from the process table (/proc/&lt;pid&gt;/stat: "pid (name) state ppid ..."),
        /// -1 when the process is gone.
        /// </summary>
        public static int GetParentProcessId(int processId)
        {
            try
            {
                string stat = File.ReadAllText("/proc/" + processId + "/stat");
                return int.Parse(stat.Substring(stat.LastIndexOf(')') + 2).Split(' ')[1]);
            }
            catch (IOException)
            {
                return -1;
            }
        }
    }
}
