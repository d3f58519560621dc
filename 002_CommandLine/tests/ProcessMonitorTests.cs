/*
 * Runs ProcessMonitor end to end against real sleep and sh processes, building each configuration
 * from CommandlineArguments through ConfigurationFactory. The tests cover finding a process by id,
 * by name while waiting for it, and under a given parent. They also cover ending through a runtime
 * limit, through cancel or kill set in the ProcessMonitoringLoop handler, and through a simulated
 * kill. FileMonitor tailing and the usage text are checked at the end. Reading /proc and starting
 * sh and sleep ties the tests to a Linux host.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using VALSALOR.Tools.ProcessMonitoring;
using VALSALOR.Tools.ProcessMonitoring.ProcessLocation;
using VALSALOR.Tools.ProcessMonitoring.Results;

namespace ProcessMonitoring.Tests
{
    /// <summary>
    /// Drives ProcessMonitor with settings from ConfigurationFactory, as Main joins them, against real processes.
    /// In one collection with AbortConditionTests, so that no other test's sleep is taken by name.
    /// </summary>
    [Collection("Processes")]
    public class ProcessMonitorTests
    {
        internal static Process Start(string file, string arguments)
        {
            // With UseShellExecute false the binary is started directly, so Process.Id is the id
            // of sleep or sh itself.
            return Process.Start(new ProcessStartInfo(file, arguments) { UseShellExecute = false });
        }

        internal static ProcessMonitoringResults Run(ProcessMonitor monitor, CommandlineArguments args)
        {
            // Arguments go through BuildConfiguration and then Run.
            return monitor.Run(ConfigurationFactory.BuildConfiguration(args));
        }

        /// <summary>
        /// Gone or a zombie that nobody has reaped yet.
        /// </summary>
        private static bool HasEnded(int processId)
        {
            // The state letter follows the command name in parentheses, so ") Z " matches a
            // zombie; a missing stat file means the pid is gone.
            string stat = "/proc/" + processId + "/stat";
            return !File.Exists(stat) || File.ReadAllText(stat).Contains(") Z ");
        }

        [Fact]
        public void RuntimeLimitKillsProcessFoundByIdAndResultsAreSaved()
        {
            using Process sleep = Start("sleep", "30");
            var monitor = new ProcessMonitor();
            var met = new List<bool>();
            // Records ConditionIsMet for each trigger; the test expects exactly one trigger, and
            // that it is true.
            monitor.AbortConditionMonitorTriggered += (s, e) => met.Add(e.ConditionIsMet);

            var results = Run(monitor, new CommandlineArguments { processId = sleep.Id, runtimeLimitSeconds = 1 });

            Assert.Equal(ProcessMonitoringEndType.ProcessKilled, results.EndType);
            Assert.Equal("Runtime limit [runtime > 1 s]", results.TerminateReason);
            Assert.Equal(new[] { true }, met);
            Assert.True(sleep.HasExited);
            // ToFile writes XML that holds the end type as an element.
            string file = Path.GetTempFileName();
            results.ToFile(file);
            Assert.Contains("<EndType>ProcessKilled</EndType>", File.ReadAllText(file));
            File.Delete(file);
        }

        [Fact]
        public void WaitForProcessTakesOnlyOneStartedAfterRunBegan()
        {
            using Process old = Start("sleep", "30");
            var monitor = new ProcessMonitor();
            using var searching = new ManualResetEventSlim();
            // The signal shows that the run has begun searching, so the sleep started below is
            // certainly newer than the run.
            monitor.SearchingForProcess += (s, e) => searching.Set();
            var run = Task.Run(() => Run(monitor, new CommandlineArguments { processName = "sleep", waitForProcess = 5000, runtimeLimitSeconds = 1 }));
            searching.Wait();
            Thread.Sleep(500);
            using Process started = Start("sleep", "30");

            Assert.Equal(ProcessMonitoringEndType.ProcessKilled, run.Result.EndType);
            // The newer sleep is chosen over the older sleep, which existed before the run began
            // and is left running.
            Assert.Equal(started.Id, monitor.MonitoredProcessInfo.Id);
            Assert.False(old.HasExited);
            old.Kill();
        }

        [Fact]
        public void ParentRuleTakesOnlyTheChildOfTheGivenParent()
        {
            using Process direct = Start("sleep", "30");
            using Process shell = Start("sh", "-c \"sleep 30 & wait\"");
            Thread.Sleep(300);
            var monitor = new ProcessMonitor();
            // Canceling on the first loop ends the run right after the process is located, with
            // MonitoringCanceled.
            monitor.ProcessMonitoringLoop += (s, e) => e.CancelMonitoring = true;

            var results = Run(monitor, new CommandlineArguments { processName = "sleep", parentProcessId = shell.Id });

            Assert.Equal(ProcessMonitoringEndType.MonitoringCanceled, results.EndType);
            // The sleep that was found has the shell as its parent, not the sleep started directly
            // by the test.
            Assert.Equal(shell.Id, ProcessLocator.GetParentProcessId(monitor.MonitoredProcessInfo.Id));
            // The found sleep has no child sleep, so a search under it finds nothing.
            Assert.Equal(ProcessMonitoringEndType.ProcessNotFound,
                Run(new ProcessMonitor(), new CommandlineArguments { processName = "sleep", parentProcessId = monitor.MonitoredProcessInfo.Id }).EndType);
            // Kill(true) takes the whole tree down, including the sleep child.
            shell.Kill(true);
            direct.Kill();
        }

        [Fact]
        public void NothingFoundEndsWithProcessNotFound()
        {
            // No process has this name, so the search ends with ProcessNotFound once the wait is
            // over.
            var results = Run(new ProcessMonitor(), new CommandlineArguments { processName = "no-such-process", waitForProcess = 300 });

            Assert.Equal(ProcessMonitoringEndType.ProcessNotFound, results.EndType);
        }

        [Fact]
        public void SimulatedTerminationLeavesProcessAlive()
        {
            using Process sleep = Start("sleep", "30");
            var monitor = new ProcessMonitor();
            KillingProcessEventArgs killing = null;
            monitor.KillingProcess += (s, e) => killing = e;

            var results = Run(monitor, new CommandlineArguments { processId = sleep.Id, runtimeLimitSeconds = 1, simulateTermination = true });

            // The simulated kill changes the end type and the event flag, and leaves the sleep
            // running.
            Assert.Equal(ProcessMonitoringEndType.ProcessKillingSimulated, results.EndType);
            Assert.True(killing.SimulateKilling);
            Assert.False(sleep.HasExited);
            sleep.Kill();
        }

        [Fact]
        public void UserKillWithKillChildProcessesKillsTheChildToo()
        {
            using Process shell = Start("sh", "-c \"sleep 30 & wait\"");
            Thread.Sleep(300);
            // Single throws unless exactly one running sleep has the shell as its parent.
            int child = Process.GetProcessesByName("sleep").Single(p => ProcessLocator.GetParentProcessId(p.Id) == shell.Id).Id;
            var monitor = new ProcessMonitor();
            // A kill set from the loop handler is reported with the reason "User".
            monitor.ProcessMonitoringLoop += (s, e) => e.KillMonitoredProcess = true;

            var results = Run(monitor, new CommandlineArguments { processId = shell.Id, killChildProcesses = true });

            Assert.Equal(ProcessMonitoringEndType.ProcessKilled, results.EndType);
            Assert.Equal("User", results.TerminateReason);
            Assert.True(shell.HasExited);
            // Polls for up to 2000 ms, because the child can outlive the shell for a moment;
            // HasEnded counts an unreaped zombie as ended.
            Assert.True(SpinWait.SpinUntil(() => HasEnded(child), 2000));
        }

        [Fact]
        public void TailReportsLinesAppendedToAFileBelowTheFolder()
        {
            string folder = Directory.CreateTempSubdirectory().FullName;
            Directory.CreateDirectory(Path.Combine(folder, "sub"));
            string file = Path.Combine(folder, "sub", "a.log");
            File.WriteAllText(file, "old\n");
            var events = new List<FileMonitoringEventArgs>();
            // The pattern passes through "/./" and still matches the file in sub, and FilePath is
            // reported in its plain form.
            using (var tail = new FileMonitor(folder + "/./*.log"))
            {
                // The list is locked because events can arrive on a thread other than the test's.
                tail.FileMonitoringEvent += (s, e) => { lock (events) events.Add(e); };
                tail.StartMonitoring(false, 1);
                File.AppendAllText(file, "new 1\nnew 2\n");
                Thread.Sleep(1500);
                tail.StopMonitoring();
            }

            Assert.Equal(FileMonitoringEventKind.MonitoringStarted, events.First().EventKind);
            Assert.Equal(file, events.First().FilePath);
            // Only the appended lines are reported; "old", written before monitoring began, is
            // not.
            Assert.Equal(new[] { "new 1", "new 2" }, events.Where(e => e.EventKind == FileMonitoringEventKind.NewContent).SelectMany(e => e.AddedLines));
            Assert.Equal(FileMonitoringEventKind.MonitoringStopped, events.Last().EventKind);
            Directory.Delete(folder, true);
        }

        [Fact]
        public void UsageTextListsTheSwitches()
        {
            string usage = Main.GetUsageText(80);

            Assert.Contains("-i, --processId", usage);
            Assert.Contains("--runtimeLimitSeconds", usage);
        }
    }
}
