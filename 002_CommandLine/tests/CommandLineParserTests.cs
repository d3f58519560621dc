/*
 * Tests pin down how the CommandLine parser binds arguments onto the private Options class, and
 * when it reports failure. The Parse helper sets the parser up case-insensitive and with mutually
 * exclusive sets checked. Options has one field for each kind of binding: short and long named
 * values, a two-member exclusive set, a flag switch, a required option, a value list capped at two
 * entries, and a help method. Further tests check the default case-sensitive parser, help text
 * sent to a HelpWriter, and the layout HelpText builds from Options within a display width.
 */
using System.Collections.Generic;
using System.IO;
using CommandLine;
using CommandLine.Text;

namespace ProcessMonitoring.Tests
{
    public class CommandLineParserTests
    {
        private class Options
        {
            /// <summary>
            /// processId and processName share the set "Id", so giving both on one command line
            /// fails, as the last theory case shows.
            /// </summary>
            [Option("i", "processId", HelpText = "[int] The ID of a process", MutuallyExclusiveSet = "Id")]
            public int processId = -1;

            [Option("n", "processName", HelpText = "[string] The Name of a process", MutuallyExclusiveSet = "Id")]
            public string processName = "";

            /// <summary>
            /// With no short name only --ratio works, and the help layout puts four spaces where a
            /// short name would stand.
            /// </summary>
            [Option(null, "ratio", HelpText = "[double] a fractional value written with a point")]
            public double ratio;

            /// <summary>
            /// A bool field is a switch that takes no value; just naming it binds true.
            /// </summary>
            [Option(null, "killChildProcesses", HelpText = "when the process will be terminated, all child processes are killed, too")]
            public bool killChildProcesses;

            /// <summary>
            /// Required: the theory case that gives only --processId fails because -o is missing.
            /// </summary>
            [Option("o", "output", Required = true)]
            public string output;

            /// <summary>
            /// A third free value makes parsing fail.
            /// </summary>
            [ValueList(MaximumElements = 2)]
            public List<string> values = new List<string>();

            /// <summary>
            /// The string returned here is exactly what the HelpWriter receives.
            /// </summary>
            [HelpOption]
            public string GetUsage()
            {
                return "usage of the test options";
            }
        }

        // As Main sets the parser up.
        private static bool Parse(Options options, params string[] args)
        {
            // CaseSensitive false lets --PROCESSID and -O match; MutuallyExclusive on makes giving
            // both members of the Id set fail.
            var settings = new CommandLineParserSettings { CaseSensitive = false, MutuallyExclusive = true };
            return new CommandLineParser(settings).ParseArguments(args, options);
        }

        [Fact]
        public void LongShortAndEqualsFormsAndSwitchesBindInAnyCase()
        {
            var options = new Options();

            // Mixes the forms: long name with a spaced value, long name with =, an upper-case
            // short name and a lower-case switch.
            Assert.True(Parse(options, "--PROCESSID", "414", "--ratio=2.75", "-O", "out.xml", "--killchildprocesses"));

            Assert.Equal(414, options.processId);
            Assert.Equal(2.75, options.ratio);
            Assert.Equal("out.xml", options.output);
            Assert.True(options.killChildProcesses);
            // A fresh Options keeps values bound by the first parse from leaking into this check.
            Assert.True(Parse(options = new Options(), "-n", "sleep", "--output=x"));
            Assert.Equal("sleep", options.processName);
        }

        [Fact]
        public void FreeValuesReachTheValueListUpToItsMaximum()
        {
            var options = new Options();

            // Free values can stand before and after an option pair, and both reach values in
            // order.
            Assert.True(Parse(options, "first", "-o", "x", "second"));
            Assert.Equal(new[] { "first", "second" }, options.values);
            Assert.False(Parse(new Options(), "first", "-o", "x", "second", "third"));
        }

        /// <summary>
        /// Cases in order: an unknown name, --processId without a value, -n whose only value would
        /// be --ratio, a non-numeric int, the required -o missing, and both Id members given.
        /// </summary>
        [Theory]
        [InlineData("-o", "x", "--unknown", "1")]
        [InlineData("-o", "x", "--processId")]
        [InlineData("-o", "x", "-n", "--ratio", "2")]
        [InlineData("-o", "x", "--processId", "abc")]
        [InlineData("--processId", "1")]
        [InlineData("-o", "x", "-i", "1", "-n", "sleep")]
        public void BrokenRulesMakeParsingFail(params string[] args)
        {
            Assert.False(Parse(new Options(), args));
        }

        [Fact]
        public void CaseCountsByDefault()
        {
            // Without settings, -O does not match -o, so the required output is missing.
            Assert.False(new CommandLineParser().ParseArguments(new[] { "-O", "x" }, new Options()));
        }

        [Fact]
        public void HelpSwitchOrFailedParsingWritesTheHelpText()
        {
            var settings = new CommandLineParserSettings { CaseSensitive = false, HelpWriter = new StringWriter() };

            // --HELP matches the help option case-insensitively, and parsing returns false even
            // though -o was given.
            Assert.False(new CommandLineParser(settings).ParseArguments(new[] { "-o", "x", "--HELP" }, new Options()));
            Assert.Equal("usage of the test options", settings.HelpWriter.ToString());
            // The same writer is reused, so the second help text is appended after the first.
            Assert.False(new CommandLineParser(settings).ParseArguments(new[] { "--unknown" }, new Options()));
            Assert.Equal("usage of the test options" + "usage of the test options", settings.HelpWriter.ToString());
        }

        [Fact]
        public void HelpTextListsEachOptionWithinTheDisplayWidth()
        {
            // Width 40 forces wrapping; the extra-newline setting puts a blank line after each
            // option.
            var help = new HelpText("Documentation") { MaximumDisplayWidth = 40, AdditionalNewLineAfterOption = true };
            help.AddPreOptionsLine("values can be separated with a space or a equal (--processId=414 -p 354)");
            help.AddOptions(new Options());
            help.AddPostOptionsLine("after");

            string text = help;
            var nl = System.Environment.NewLine;

            // The pre-options line breaks after "or", which leaves a 39-character line.
            Assert.StartsWith("Documentation" + nl + "values can be separated with a space or" + nl, text);
            Assert.All(text.Split(nl), line => Assert.True(line.Length <= 40, line));
            // The names are padded to column 28, so "[int] The ID" ends at 40; adding " of" would
            // exceed that, so "of a process" wraps under the same 28-space indent.
            Assert.Contains("-i, --processId             [int] The ID" + nl + "                            of a process" + nl + nl, text);
            Assert.Contains(nl + "    --ratio                 [double] a" + nl, text);
            Assert.EndsWith(nl + "after" + nl, text);
        }
    }
}
