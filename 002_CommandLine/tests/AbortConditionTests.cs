/*
 * Tests each abort condition end to end against real processes. Command-line arguments that name a
 * child process go through ConfigurationFactory into ProcessMonitor, and the end type and
 * TerminateReason show which condition ended the run. Every run sets runtimeLimitSeconds, so a
 * condition that is never met ends the run as "Runtime limit" instead of hanging. The Processes
 * collection runs these tests one after another.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using VALSALOR.Tools.ProcessMonitoring;
using VALSALOR.Tools.ProcessMonitoring.Results;
using static ProcessMonitoring.Tests.ProcessMonitorTests;

namespace ProcessMonitoring.Tests
{
    /// <summary>
    /// Each abort condition through ConfigurationFactory and ProcessMonitor against a real process;
    /// a runtime limit ends a run whose condition is never met.
    /// </summary>
    [Collection("Processes")]
    public class AbortConditionTests
    {
        /// <summary>
        /// exec makes sh replace itself with yes, so the monitored pid is the one writing at full
        /// speed into /dev/null and keeping a core busy.
        /// </summary>
        private const string Yes = "-c \"exec yes > /dev/null\"";

        /// <summary>
        /// Runs in the background and returns once the monitoring has begun.
        /// </summary>
        private static Task<ProcessMonitoringResults> RunInBackground(CommandlineArguments args)
        {
            var monitor = new ProcessMonitor();
            using var started = new ManualResetEventSlim();
            monitor.ProcessMonitoringStarted += (s, e) => started.Set();
            var run = Task.Run(() => Run(monitor, args));
            // Returns only after ProcessMonitoringStarted, which Run raises once its monitors are
            // built, so a file monitor has already listed the existing files before the test
            // writes any.
            started.Wait();
            return run;
        }

        [Theory]
        [InlineData("sh", Yes, "cpuUsageHigh", "30;1;0.2", "CPU usage high")]
        [InlineData("sleep", "30", "cpuUsageLow", "5;1;0.2", "CPU usage low")]
        [InlineData("sh", Yes, "cpuUsageStatic", "40;1;0.5", "CPU usage static")]
        [InlineData("sh", Yes, "threadCpuCoreUsage", "30;1;0.2", "Thread CPU core usage high")]
        [InlineData("sleep", "30", "memoryUsageHigh", "0.2;1;0.2", "Memory usage high")]
        [InlineData("sleep", "30", "memoryUsageLow", "1000;1;0.2", "Memory usage low")]
        [InlineData("sleep", "30", "memoryUsageStatic", "5;1;0.2", "Memory usage static")]
        public void UsageConditionKillsOnceMetForItsTimespan(string file, string arguments, string option, string value, string reason)
        {
            using Process process = Start(file, arguments);
            // cpuCores 1 fixes the core count that the CPU monitors get, whatever the machine has;
            // the 4-second runtime limit ends a run whose condition is never met, and its reason
            // then fails the StartsWith check.
            var args = new CommandlineArguments { processId = process.Id, runtimeLimitSeconds = 4, cpuCores = 1 };
            // Sets the public field named by option, so one theory covers every usage option; each
            // value gives the limit and then the seconds it must hold, as "30;1;0.2" does.
            typeof(CommandlineArguments).GetField(option).SetValue(args, value);
            var watch = Stopwatch.StartNew();

            var results = Run(new ProcessMonitor(), args);

            Assert.Equal(ProcessMonitoringEndType.ProcessKilled, results.EndType);
            Assert.StartsWith(reason + " [", results.TerminateReason);
            // A condition that must hold for 1 second cannot end the run any sooner.
            Assert.True(watch.Elapsed >= TimeSpan.FromSeconds(1));
        }

        [Fact]
        public void FractionalValuesTakeAPointOnACommaCulture()
        {
            CultureInfo culture = CultureInfo.CurrentCulture;
            // de-DE uses a comma as its decimal separator, so parsing by the current culture would
            // misread "2.75".
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                var trigger = ConfigurationFactory.BuildConfiguration(new CommandlineArguments { cpuUsageHigh = "2.75;1.5" }).TerminationTriggerRules.CpuUsage.HighPercent;
                Assert.Equal(2.75, trigger.units);
                Assert.Equal(TimeSpan.FromSeconds(1.5), trigger.timespan);
            }
            finally { CultureInfo.CurrentCulture = culture; }
        }

        [Fact]
        public void GuiNotRespondingIsListedButLinuxProcessesAlwaysRespond()
        {
            using Process sleep = Start("sleep", "30");
            var monitor = new ProcessMonitor();

            // The one-second runtime limit ends the run before the GUI condition does.
            var results = Run(monitor, new CommandlineArguments { processId = sleep.Id, runtimeLimitSeconds = 1, noRespondingGuiSeconds = 1 });

            Assert.Contains("GUI not responding: GUI not responding > 1 s", monitor.MonitorConditionsInfo);
            Assert.Equal("Runtime limit [runtime > 1 s]", results.TerminateReason);
        }

        [Fact]
        public void FileLastWriteTimeKillsOnceNoNewFileIsWrittenForItsTimespan()
        {
            string folder = Directory.CreateTempSubdirectory().FullName;
            using Process sleep = Start("sleep", "30");
            var run = RunInBackground(new CommandlineArguments { processId = sleep.Id, runtimeLimitSeconds = 10, fileLastWriteTime = folder + "/*.log;1" });
            // Appends every 300 ms for about 1.8 seconds, so a.log is never left unwritten for a
            // whole second while the loop runs.
            for (int i = 0; i < 6; i++)
            {
                Thread.Sleep(300);
                File.AppendAllText(Path.Combine(folder, "a.log"), i + "\n");
            }
            // Timed from the last write; the one-second condition should end the run 0.8 to 2
            // seconds later, which leaves room for the 200 ms polling.
            var watch = Stopwatch.StartNew();

            Assert.StartsWith("File last write time [", run.Result.TerminateReason);
            Assert.InRange(watch.Elapsed.TotalSeconds, 0.8, 2);
            Directory.Delete(folder, true);
        }

        [Fact]
        public void FileContainsStringWatchesExistingFilesOnlyWithMonitorExistingFiles()
        {
            string folder = Directory.CreateTempSubdirectory().FullName;
            Directory.CreateDirectory(Path.Combine(folder, "sub"));
            File.WriteAllText(Path.Combine(folder, "old.log"), "error\n");
            using Process sleep = Start("sleep", "30");
            // "./" takes in sub too, and the values after the mask are the texts searched for;
            // without monitorExistingFiles old.log is ignored although it holds "error", so the
            // 1-second runtime limit ends the first run.
            var args = new CommandlineArguments { processId = sleep.Id, runtimeLimitSeconds = 1, fileContainsString = folder + "/./*.log;fatal;error" };

            Assert.StartsWith("Runtime limit", Run(new ProcessMonitor(), args).TerminateReason);

            using Process second = Start("sleep", "30");
            args.processId = second.Id;
            args.runtimeLimitSeconds = 10;
            var run = RunInBackground(args);
            // new.log is created after monitoring began, so it is watched, but "all fine" holds
            // neither text.
            File.WriteAllText(Path.Combine(folder, "sub", "new.log"), "all fine\n");
            Thread.Sleep(500);
            // Half a second without a match must leave the run going.
            Assert.False(run.IsCompleted);
            File.AppendAllText(Path.Combine(folder, "sub", "new.log"), "a fatal error\n");
            // Result blocks until the run has ended.
            Assert.StartsWith("File contains string [", run.Result.TerminateReason);

            using Process third = Start("sleep", "30");
            args.processId = third.Id;
            // With existing files watched, old.log's "error" is enough to end the third run.
            args.monitorExistingFiles = true;
            Assert.StartsWith("File contains string [", Run(new ProcessMonitor(), args).TerminateReason);
            Directory.Delete(folder, true);
        }
    }
}
