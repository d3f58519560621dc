/*
 * Holds the monitor's command-line options as public fields that the CommandLine library fills
 * from their Option attributes, and turns the compound semicolon-separated options into typed
 * values through read-only properties. Each threshold option is a value;timeoutSec(;averagingSec)
 * string. Its properties split it on demand with ParseDouble and ParseTimespan, so nothing is
 * checked until a property is read. Options that were not given keep their field initializers, and
 * the derived properties turn those into -1 or TimeSpan.MinValue. GetUsage builds the console help
 * from the same attributes plus fixed example lines.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using CommandLine;
using CommandLine.Text;
using Microsoft.VisualBasic;

namespace VALSALOR.Tools.ProcessMonitoring
{
    /// <summary>
    /// There is no constructor logic: every field keeps its initializer until the parser overwrites
    /// it, so the -1 and empty-string initializers also serve as "not given" markers that are read
    /// downstream.
    /// </summary>
    public class CommandlineArguments
    {
        /// <summary>
        /// -1 means no process ID was given. This option shares the ProcessIdentifier mutually
        /// exclusive set with processName, which declares the two as alternative ways to name the
        /// target.
        /// </summary>
        [Option("i", "processId",
            HelpText = "[int] The ID of a runninig process to monitor", MutuallyExclusiveSet = "ProcessIdentifier")]
        public int processId = -1;

        /// <summary>
        /// An empty string means no name was given; it is copied unchanged into the process
        /// specification.
        /// </summary>
        [Option("n", "processName",
            HelpText =
                "[string] The Name of a process to monitor, without the .exe extension. Actually running or started later in combination with option -waitForProcess",
            MutuallyExclusiveSet = "ProcessIdentifier")]
        public string processName = string.Empty;

        /// <summary>
        /// -1 is the value when the option is omitted, and per the help text 0 selects the
        /// monitor's own parent. The value is copied unchanged into the settings.
        /// </summary>
        [Option("p", "parentProcessId", HelpText =
            "[int] The process has to be a child of this parent process. When set to 0, the own parent process will be used. When omitted, the process will be searched anywhere.")]
        public int parentProcessId = -1;

        /// <summary>
        /// The value is in milliseconds. BuildConfiguration converts it only when it is greater
        /// than 0, so 0 and negative values leave the settings default.
        /// </summary>
        [Option("w", "waitForProcess", HelpText =
            "[int] Time to wait for a matching process when specified by processName in Milliseconds. When omitted or 0, the process has already to be running. When >0 already running processes are ignored and the first new matching process within the timespan will be monitored.")]
        public int waitForProcess;

        [Option(null, "titlePrefix",
            HelpText = "[string] will ad a prefix to the console windows title for identification purposes.")]
        public string titlePrefix = "";

        [Option(null, "titleExtension",
            HelpText = "[string] will be appended to the console windows title for identification purposes.")]
        public string titleExtension = "";

        [Option(null, "saveResultsTo",
            HelpText =
                "[string] relative (to the path containing ProcessMonitor.exe) path and file Name where to save the results of the monitoring")]
        public string saveResultsTo = "";


        [Option(null, "killChildProcesses", HelpText = "when the process will be terminated, all child processse are killed, too")]
        public bool killChildProcesses;

        [Option(null, "simulateTermination", HelpText = "the termination of a process will be only simulated")]
        public bool simulateTermination;

        /// <summary>
        /// -1 disables this limit. BuildConfiguration applies only positive values and converts the
        /// seconds to a TimeSpan.
        /// </summary>
        [Option(null, "runtimeLimitSeconds", HelpText = "[int] the process will be killed after the speficied time in seconds")]
        public int runtimeLimitSeconds = -1;

        /// <summary>
        /// The same positive-only rule applies as for runtimeLimitSeconds, so the initializer -1
        /// leaves the check unset.
        /// </summary>
        [Option(null, "noRespondingGuiSeconds",
            HelpText =
                "[int] the process will be killed when its GUI does not respond longer then the speficied time in seconds")]
        public int noRespondingGuiSeconds = -1;

        [Option(null, "waitForReturnOnExitSeconds", HelpText = "[int] seconds to wait for return keypress before ending the program. Defaults to 0 for instant exit.")]
        public int waitForReturnOnExitSeconds;


        /// <summary>
        /// The value is copied as-is into the CPU settings, including 0.
        /// </summary>
        [Option(null, "cpuCores", HelpText = "[int] number of CPU Cores the process will use, needed for correct calculation of CPU-UsagePercent. If omitted or 0, all available Cores are used.")]
        public int cpuCores;

        /// <summary>
        /// This string is read only through the cpuUsageHigh properties below. For example, 95;30
        /// gives 95 percent, a 30 s timeout and a 3 s averaging window.
        /// </summary>
        [Option(null, "cpuUsageHigh", HelpText = "[percent;timeoutSec(;averagingTimespanSec)] the Process will be killed if the CPU-Usage is higher then [percent] for longer then [timeoutSec] Seconds. Each measure is an average over a timespan of [averagingTimespanSec] milliseconds, which defaults to 1/10 [timeoutSec].")]
        public string cpuUsageHigh = "";

        [Option(null, "cpuUsageLow", HelpText = "[percent;timeoutSec(;averagingTimespanSec)] the Process will be killed if the CPU-Usage is lower then [percent] for longer then [timeoutSec] Seconds. Each measure is an average over a timespan of [averagingTimespanSec] milliseconds, which defaults to 1/10 [timeoutSec].")]
        public string cpuUsageLow = "";

        /// <summary>
        /// This uses the same three-part layout, but the first part is a band of plus or minus this
        /// offset rather than an absolute threshold.
        /// </summary>
        [Option(null, "cpuUsageStatic", HelpText = "[percentOffset;timeoutSec(;averagingTimespanSec)] the Process will be killed if the CPU-Usage stays withing -/+ [percentOffset] for longer then [timeoutSec] Seconds. Each measure is an average over a timespan of [averagingTimespanSec] milliseconds, which defaults to 1/10 [timeoutSec].")]
        public string cpuUsageStatic = "";

        [Option(null, "threadCpuCoreUsage", HelpText = "[percent;timeoutSec(;averagingTimespanSec)] the Process will be killed if the CpuCore-Usage of a single Thread is higher then [percent] for longer then [timeoutSec] Seconds. Each measure is an average over a timespan of [averagingTimespanSec] milliseconds, which defaults to 1/10 [timeoutSec].")]
        public string threadCpuCoreUsage = "";


        /// <summary>
        /// The option name is usePrivateWorkingSet while the field is memoryUsePrivateWorkingSet,
        /// so search for the option by its attribute text.
        /// </summary>
        [Option(null, "usePrivateWorkingSet", HelpText = "use the private memory working set only (instead of the complete working set including shared memory)")]
        public bool memoryUsePrivateWorkingSet;

        [Option(null, "memoryUsageHigh", HelpText = "[megabytes;timeoutSec(;averagingTimespanSec)] the Process will be killed if the memory-Usage is higher then [megabytes] for longer then [timeoutSec] Seconds. Each measure is an average over a timespan of [averagingTimespanSec] milliseconds, which defaults to 1/10 [timeoutSec].")]
        public string memoryUsageHigh = "";

        [Option(null, "memoryUsageLow", HelpText = "[megabytes;timeoutSec(;averagingTimespanSec)] the Process will be killed if the memory-Usage is Lower then [megabytes] for longer then [timeoutSec] Seconds. Each measure is an average over a timespan of [averagingTimespanSec] milliseconds, which defaults to 1/10 [timeoutSec].")]
        public string memoryUsageLow = "";

        [Option(null, "memoryUsageStatic", HelpText = "[megabytesOffset;timeoutSec(;averagingTimespanSec)] the Process will be killed if the memory-Usage stays within +/- [megabytesOffset] for longer then [timeoutSec] Seconds. Each measure is an average over a timespan of [averagingTimespanSec] milliseconds, which defaults to 1/10 [timeoutSec].")]
        public string memoryUsageStatic = "";


        [Option(null, "monitorExistingFiles", HelpText =
            "if set, previously existing files are monitored, too by [fileLastWriteTime] and [fileContainsString], if omitted only new created files will be monitored")]
        public bool monitorExistingFiles;

        [Option(null, "tailTextFile",
            HelpText =
                "[C:\\temp\\MyProcess*.log] find the first file in [C:\\temp\\] [C:\\temp\\.\\MyProcess*.log] find the first file in any sub dirs [C:\\temp\\....]. File will be monitored and new content will be printed to the console of ProcessMonitor Window.")]
        public string tailTextFile = "";

        /// <summary>
        /// The initializer 5 is kept when the option is omitted; the help text documents 0 as
        /// switching forced tailing off.
        /// </summary>
        [Option(null, "tailForceSeconds",
            HelpText =
                "[int] interval in seconds the file will be forced tailed without detected changes. #Default:[5 seconds]. #Doc:[Value 0 deactivates this methode]")]
        public int tailForceSeconds = 5;

        /// <summary>
        /// Both parts are required. Without a semicolon the derived filemask is empty and the
        /// timeout is TimeSpan.MinValue.
        /// </summary>
        [Option(null, "fileLastWriteTime",
            HelpText =
                "[x:\\path\\filemask*.log;timeoutSec] search for all files in [x:\\path\\] [x:\\path\\.\\filemask*.log;timeoutSec] search for all files including any subdirs of [x:\\path\\....]. The process will be killed if none of the files specified by the [filemask] is changed longer then specified by [timeoutSec]")]
        public string fileLastWriteTime = "";

        /// <summary>
        /// Everything before the first semicolon is the mask, and the rest are search strings in
        /// which a backslash-semicolon stands for a literal semicolon.
        /// </summary>
        [Option(null, "fileContainsString",
            HelpText =
                "[x:\\path\\filemask*.*log*;String1(;String2;StringN)] search for first file 'filemask*.*log*' in path x:\\path [x:\\path\\.\\filemask*.*log*;String1(;String2;StringN)] search for first file 'filemask*.*log*' in any subdir begining with path [x:\\path\\....]. The process will be killed if one of the files specified by the [filemask] conains any of the specified strings. Caution: if a String contains a semicolon you have to escape it with a backslash (like this \\;), otherwise the String will be split into two strings!")]
        public string fileContainsString = "";

        /// <summary>
        /// This is part 1 of the option. An omitted option splits into a single empty part, which
        /// fails to parse and yields -1, as does any unparsable text.
        /// </summary>
        public double cpuUsageHighPercent => ParseDouble(cpuUsageHigh);
        /// <summary>
        /// This is part 2, read as seconds. It is TimeSpan.MinValue when the part is absent,
        /// negative or unparsable.
        /// </summary>
        public TimeSpan cpuUsageHighTimespan => ParseTimespan(cpuUsageHigh, 2);
        /// <summary>
        /// Part 3 is used if present, otherwise one tenth of the timeout: 95;30 gives 30000 ms / 10
        /// = 3000 ms, while 10;120;5 uses its explicit 5 s. With no timeout, the fallback is
        /// computed from TimeSpan.MinValue and is negative.
        /// </summary>
        public TimeSpan cpuUsageHighAveragingTimespan => ParseTimespan(cpuUsageHigh, 3, TimeSpan.FromMilliseconds(cpuUsageHighTimespan.TotalMilliseconds / 10));

        public double cpuUsageLowPercent => ParseDouble(cpuUsageLow);
        public TimeSpan cpuUsageLowTimespan => ParseTimespan(cpuUsageLow, 2);
        public TimeSpan cpuUsageLowAveragingTimespan => ParseTimespan(cpuUsageLow, 3, TimeSpan.FromMilliseconds(cpuUsageLowTimespan.TotalMilliseconds / 10));

        /// <summary>
        /// The parsing is the same as for the high/low groups, but part 1 is read as the allowed
        /// offset around the measured value.
        /// </summary>
        public double cpuUsageStaticPercentOffset => ParseDouble(cpuUsageStatic);
        public TimeSpan cpuUsageStaticTimespan => ParseTimespan(cpuUsageStatic, 2);
        public TimeSpan cpuUsageStaticAveragingTimespan => ParseTimespan(cpuUsageStatic, 3, TimeSpan.FromMilliseconds(cpuUsageStaticTimespan.TotalMilliseconds / 10));

        public double threadCpuCoreUsagePercent => ParseDouble(threadCpuCoreUsage);
        public TimeSpan threadCpuCoreUsageTimespan => ParseTimespan(threadCpuCoreUsage, 2);
        public TimeSpan threadCpuCoreUsageAveragingTimespan => ParseTimespan(threadCpuCoreUsage, 3, TimeSpan.FromMilliseconds(threadCpuCoreUsageTimespan.TotalMilliseconds / 10));

        /// <summary>
        /// The memory groups reuse the same parsing, with part 1 read as megabytes and the same
        /// one-tenth averaging fallback.
        /// </summary>
        public double memoryUsageHighMegabytes => ParseDouble(memoryUsageHigh);
        public TimeSpan memoryUsageHighTimespan => ParseTimespan(memoryUsageHigh, 2);
        public TimeSpan memoryUsageHighAveragingTimespan => ParseTimespan(memoryUsageHigh, 3, TimeSpan.FromMilliseconds(memoryUsageHighTimespan.TotalMilliseconds / 10));

        public double memoryUsageLowMegabytes => ParseDouble(memoryUsageLow);
        public TimeSpan memoryUsageLowTimespan => ParseTimespan(memoryUsageLow, 2);
        public TimeSpan memoryUsageLowAveragingTimespan => ParseTimespan(memoryUsageLow, 3, TimeSpan.FromMilliseconds(memoryUsageLowTimespan.TotalMilliseconds / 10));

        public double memoryUsageStaticMegabytesOffset => ParseDouble(memoryUsageStatic);
        public TimeSpan memoryUsageStaticTimespan => ParseTimespan(memoryUsageStatic, 2);
        public TimeSpan memoryUsageStaticAveragingTimespan => ParseTimespan(memoryUsageStatic, 3, TimeSpan.FromMilliseconds(memoryUsageStaticTimespan.TotalMilliseconds / 10));

        /// <summary>
        /// Split(';')[0] is the text before the first semicolon. Without any semicolon the mask is
        /// empty, so a bare path with no timeout is not used as the mask.
        /// </summary>
        public string fileModifyDateStaticFilemask => fileLastWriteTime.IndexOf(";", StringComparison.Ordinal) >= 0 ? fileLastWriteTime.Split(';')[0] : "";
        /// <summary>
        /// Part 2 is read as seconds; any further parts are ignored.
        /// </summary>
        public TimeSpan fileModifyDateStaticTimespan => ParseTimespan(fileLastWriteTime, 2);

        public string fileContainsStringFilemask => fileContainsString.IndexOf(";", StringComparison.Ordinal) >= 0 ? fileContainsString.Split(';')[0] : "";
        public IEnumerable<string> fileContainsStringStrings {
            get {
                // IndexOf returns -1 when there is no semicolon, which makes startIndex 0 and
                // falls through to the empty list.
                int startIndex = fileContainsString.IndexOf(";", StringComparison.Ordinal) + 1;
                if (startIndex > 0)
                {
                    // This character is a temporary separator. Escaped semicolons are first parked
                    // as a double backslash plus a colon, the remaining semicolons become this
                    // character, and the parked sequences then turn back into plain semicolons
                    // before splitting on it. For the text after the mask a;b\; c, this yields the
                    // two strings a and "b; c".
                    char placeholder = Convert.ToChar(250); 
                    return new StringBuilder(fileContainsString.Substring(startIndex))
                        .Replace("\\;", "\\\\:")
                        .Replace(";", placeholder.ToString())
                        .Replace("\\\\:", ";")
                        .ToString()
                        .Split(placeholder);
                }
                // This list is returned when the option has no semicolon, including when the
                // option was never given.
                return new List<string>();
            }
        }


        /// <summary>
        ///     Get the usage string for console output of help text.
        /// </summary>
        /// <param name="MaximumDisplayWidth">width of the console window for linebreaks</param>
        public string GetUsage(int MaximumDisplayWidth)
        {
            // MaximumDisplayWidth sets where the library wraps long option descriptions.
            var help = new HelpText("Documentation for JFProcessMonitor")
            {
                MaximumDisplayWidth = MaximumDisplayWidth
            };
            help.AddPreOptionsLine("--------------------------------------------------");
            help.AddPreOptionsLine("");
            help.AddPreOptionsLine("short options are prefixed with a single hypen  (-i)");
            help.AddPreOptionsLine("long options are prefixed with a double hypen   (--processId)");
            help.AddPreOptionsLine("values can be separated with a space or a equal (--processId=414 -p 354)");
            help.AddPreOptionsLine("fractional double values are written as 2.75 (--cpuUsageLowPercent 2.75)");
            help.AddPreOptionsLine("");
            // This is set before AddOptions so the option list is rendered with a blank line after
            // each entry.
            help.AdditionalNewLineAfterOption = true;
            // This reads this instance's Option attributes to list each option with its HelpText.
            // Lines added before this call appear above the list, and the AddPostOptionsLine lines
            // appear below it.
            help.AddOptions(this);

            help.AddPostOptionsLine("");
            help.AddPostOptionsLine("");
            help.AddPostOptionsLine($"some usage examples");
            help.AddPostOptionsLine($"-------------------");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"JFProcessMonitor --processId 1753 --runtimeLimitSeconds 60");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine(
                $"monitors an existing process with PID 1753. The process will be terminated when running longer then 60 seconds.");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"");
            // The averaging figures in these example descriptions follow the one-tenth fallback of
            // the AveragingTimespan properties: a 30 s timeout gives 3 s and a 600 s timeout gives
            // 60 s.
            help.AddPostOptionsLine($"JFProcessMonitor --processName worker --killChildProcesses --cpuCores 1 --cpuUsageHigh 95;30");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine(
                $"monitors an existing process named worker.exe, which is a child process of the own parent process. The process will be terminated with all its child processes when the cpu usage is beyound 95% for a time longer then 30 seconds. Each measure will be an average of 3 seconds (10% of the timeout). The process will only use one CPU core.");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"JFProcessMonitor -n worker -p 0 -w 2500 --memoryUsageStatic 10;120;5");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine(
                "will monitor a process named worker.exe, which should start within 2500ms as a child of the own parent process. This process will be terminated if its memory usage stays static for more then 120sec within a range of +/- 10MB. Each measure will be an average of 5 seconds.");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"JFProcessMonitor -n worker -w 2500 --parentProcessId 846 --cpuUsageLow 2;600");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine(
                $"will monitor a process named worker.exe, which should start within 2500ms as a child of the process with ID 846. This process will be terminated if its cpu usage keeps lower then 2% for more then 600sec. Each measure will be an average of 60 seconds (10% of the timeout).");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"JFProcessMonitor -i 1000 --threadCpuCoreUsage 90;30;2");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine(
                "will monitor an existing process with the ID 1000. This process will be terminated if one of its threads uses more then 90% of a single CPU-Core for more then 30sec. Each measure will be an average of 2 seconds.");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine("JFProcessMonitor -i 1000 --fileLastWriteTime \"c:\\path\\to files\\*.log;60\"");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine(
                "will monitor an existing process with the ID 1000. This process will be terminated when no file named [*.log] in [C:\\path\\to files] is modified for longer then 60 seconds. Only files created after monitoring starts are watched.");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine($"");
            // The escaped "\;" inside this example is the backslash-semicolon escape that
            // fileContainsStringStrings turns into a literal semicolon.
            help.AddPostOptionsLine("JFProcessMonitor -i 1000 --monitorExistingFiles --fileContainsString \"c:\\path\\to files\\*.log;error #7520;failing process;exception\\; giving up\"");
            help.AddPostOptionsLine($"");
            help.AddPostOptionsLine(
                "will monitor an existing process with the ID 1000. This process will be terminated if any of the strings [error #7520], [failing process] or [exception; giving up] is found in any file [*.log] in [C:\\path\\to files]. Previously existing files are monitored, too.");
            help.AddPostOptionsLine($"");


            // HelpText converts implicitly to string, which renders the heading, the pre-option
            // lines, the option list and the post-option lines in that order.
            return help;
        }

        /// <summary>
        /// argumentNumber is 1-based. Out of range positions and unparsable parts both yield
        /// defaultValue. Parts are read with the invariant culture, so 2.75 is 2.75 on every system.
        /// </summary>
        private double ParseDouble(string str, int argumentNumber = 1, double defaultValue = -1)
        {
            // The whole option string is split, so an empty option gives one empty part, which
            // fails TryParse and returns defaultValue.
            var parts = str.Split(';');
            // Parsing uses NumberStyles.Float plus AllowThousands with the invariant culture: 2.75
            // reads as 2.75 and 1,000 as 1000 regardless of the system locale.
            return parts.Length >= argumentNumber && argumentNumber > 0
                ? Double.TryParse(parts[argumentNumber - 1], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double number)
                    ? number
                    : defaultValue
                : defaultValue;
        }

        /// <summary>
        /// This selects parts the same way as ParseDouble, but TryParse uses the current culture's
        /// integer rules and the fallback is 1.
        /// </summary>
        private int ParseInt32(string str, int argumentNumber = 1, int defaultValue = 1)
        {
            var parts = str.Split(';');
            return parts.Length >= argumentNumber && argumentNumber > 0
                ? Int32.TryParse(parts[argumentNumber - 1], out int number)
                    ? number
                    : defaultValue
                : defaultValue;
        }

        /// <summary>
        /// Absent or invalid parts map to TimeSpan.MinValue, which can be told apart from any
        /// parsed value because parsed values are never negative.
        /// </summary>
        private TimeSpan ParseTimespan(string str, int argumentNumber = 1)
        {
            return ParseTimespan(str, argumentNumber, TimeSpan.MinValue);
        }

        private TimeSpan ParseTimespan(string str, int argumentNumber, TimeSpan defaultValue)
        {
            // Passing -1 as the fallback means any negative or unparsable part gives defaultValue,
            // while 0 is accepted.
            double seconds = ParseDouble(str, argumentNumber, -1);
            // Seconds become whole milliseconds through Convert.ToInt32, which rounds: 2.5 gives
            // 2500 ms and 0.0004 gives 0 ms. Values above about 2147483 seconds exceed the Int32
            // range and throw OverflowException.
            return seconds >= 0 ? TimeSpan.FromMilliseconds(Convert.ToInt32(seconds * 1000)) : defaultValue;
        }
    }
}
