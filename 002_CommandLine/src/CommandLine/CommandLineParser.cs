using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;

namespace CommandLine {
    /// <summary>
    /// Default implementation of <see cref="ICommandLineParser"/>.
    /// </summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling",
        Justification = "Design decision to have the following class as a facade for the whole command line parsing.")]
    public class CommandLineParser : ICommandLineParser {
        /// <summary>
        /// Fixed at construction; both parsing paths and ParseHelp read from it.
        /// </summary>
        private CommandLineParserSettings _settings;

        /// <summary>
        /// Default <see cref="CommandLineParser"/> with a default <see cref="CommandLineParserSettings"/>.
        /// </summary>
        public CommandLineParser() {
            _settings = new CommandLineParserSettings();
        }

        /// <summary>
        /// Default <see cref="CommandLineParser"/> configured by passed <see cref="CommandLineParserSettings"/> object.
        /// </summary>
        /// <exception cref="ArgumentNullException">In case <paramref name="settings"/> is a null reference.</exception>
        public CommandLineParser(CommandLineParserSettings settings) {
            Assumes.NotNull(settings, "settings");
            _settings = settings;
        }

        #region ICommandLineParser Members

        /// <summary>
        /// Parses argument array using passed type instance.
        /// </summary>
        /// <param name="args">Argument array.</param>
        /// <param name="options">Object's instance used for CLR type.</param>
        /// <returns>True if parsing process succeed.</returns>
        /// <exception cref="ArgumentNullException">In case <paramref name="args"/> or <paramref name="options"/> are null references.</exception>
        public virtual bool ParseArguments(string[] args, object options) {
            return ParseArguments(args, options, _settings.HelpWriter);
        }

        /// <summary>
        /// Parses argument array and writes to passed text writer.
        /// </summary>
        /// <param name="args">Argument array.</param>
        /// <param name="options">Object's instance used for CLR type.</param>
        /// <param name="helpWriter">Writer used when printing help.</param>
        /// <returns>True if parsing process succeed.</returns>
        /// <exception cref="ArgumentNullException">In case <paramref name="args"/> or <paramref name="options"/> are null references.</exception>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "2")]
        [SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "object")]
        public virtual bool ParseArguments(string[] args, object options, TextWriter helpWriter) {
            Assumes.NotNull(args, "args");
            Assumes.NotNull(options, "options");

            // Looks on the options object for a method marked with HelpOptionAttribute.
            var helpInfo = ReflectionUtil.RetrieveMethod<HelpOptionAttribute>(options);

            // Help handling needs both a help method and a writer. Otherwise only plain parsing
            // runs, and a help switch is just another token.
            if (helpInfo != null && helpWriter != null)
            {
              bool bParsingStopped;
              // A help switch anywhere wins, and option parsing is then skipped entirely.
              if (ParseHelp(args, helpInfo.Right))
              {
                bParsingStopped = true;
              }
              else
              {
                bParsingStopped = !DoParseArguments(args, options);
              }
              // A help request and a failed parse are handled alike: the help text is written and
              // false is returned.
              if (bParsingStopped)
              {
                    string text;
                    HelpOptionAttribute.InvokeMethod(options, helpInfo, out text);
                    helpWriter.Write(text);
                    return false;
              }
              else
              {
                return true;
              }

            }
            return DoParseArguments(args, options);
        }

        #endregion

        /// <summary>
        /// Returns false when an argument parser signals Stop, when a free value is refused, or
        /// when the option rules fail. Free values are dropped when the options type defines no
        /// value list.
        /// </summary>
        private bool DoParseArguments(string[] args, object options) {
            bool stop = false;
            var optionMap = OptionInfo.CreateMap(options, _settings);
            var valueList = new TargetWrapper(options);

            for (var argument = new StringArrayEnumerator(args);
                argument.MoveNext();
                /* noop */) {
                var token = argument.Current;

                // Null and empty tokens are skipped without error.
                if (token != null && token.Length > 0) {
                    var argumentParser = ArgumentParser.Create(token);

                    if (argumentParser != null) {
                        var state = argumentParser.Parse(argument, optionMap, options);

                        if ((state & ParserState.Stop) == ParserState.Stop) {
                            stop = true;
                            break;
                        }

                        // The parser used the following token as this option's value, so it is
                        // stepped over here. At the end of the array this extra MoveNext just
                        // fails, and the loop then ends.
                        if ((state & ParserState.MoveOnNextToken) == ParserState.MoveOnNextToken) {
                            argument.MoveNext();
                        }
                    }
                    else if (valueList.IsValueListDefined) {
                        if (!valueList.AddValueItemIfAllowed(token)) {
                            stop = true;
                            break;
                        }
                    }
                }
            }

            // Short-circuit: the option rules are checked only when nothing stopped parsing
            // earlier.
            stop = stop || !optionMap.EnforceRules();

            return !stop;
        }

        /// <summary>
        /// Compares every token with the short and long help names, so a token that matches the
        /// help switch triggers help wherever it appears, even in a value position.
        /// </summary>
        private bool ParseHelp(string[] args, HelpOptionAttribute helpOption) {
            var isCase = _settings.CaseSensitive;

            for (var index = 0; index < args.Length; ++index) {
                if (!string.IsNullOrEmpty(helpOption.ShortName)) {
                    if (ArgumentParser.CompareShort(args[index], helpOption.ShortName, isCase)) {
                        return true;
                    }
                }

                if (!string.IsNullOrEmpty(helpOption.LongName)) {
                    if (ArgumentParser.CompareLong(args[index], helpOption.LongName, isCase)) {
                        return true;
                    }
                }
            }

            return false;
        }
    }
}
