using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace CommandLine.Text
{
    /// <summary>
    /// Builds the usage text: the heading, the lines before the options, each [Option] field with
    /// its help text, and the lines after, every line wrapped at word boundaries to
    /// MaximumDisplayWidth.
    /// </summary>
    public class HelpText
    {
        private readonly string _heading;
        private readonly List<string> _preOptionsLines = new List<string>();
        private readonly List<Pair<string, string>> _options = new List<Pair<string, string>>();
        private readonly List<string> _postOptionsLines = new List<string>();

        /// <summary>
        /// Initialize a new instance of the <see cref="HelpText"/> class with its heading.
        /// </summary>
        public HelpText(string heading)
        {
            _heading = heading;
        }

        /// <summary>
        /// Gets or sets the width that every line is wrapped to. 80 by default.
        /// </summary>
        public int MaximumDisplayWidth { get; set; } = 80;

        /// <summary>
        /// Gets or sets whether a blank line follows each option.
        /// </summary>
        public bool AdditionalNewLineAfterOption { get; set; }

        public void AddPreOptionsLine(string value)
        {
            _preOptionsLines.Add(value);
        }

        public void AddPostOptionsLine(string value)
        {
            _postOptionsLines.Add(value);
        }

        /// <summary>
        /// Adds each [Option] field of the options object as "-s, --long" (or only the name it
        /// has) with its help text.
        /// </summary>
        public void AddOptions(object options)
        {
            foreach (var field in ReflectionUtil.RetrieveFields<OptionAttribute>(options))
            {
                var option = field.Right;
                var names = option.HasShortName ? "-" + option.ShortName : "  ";
                if (option.HasLongName)
                {
                    names += (option.HasShortName ? ", " : "  ") + "--" + option.LongName;
                }
                _options.Add(new Pair<string, string>(names, option.HelpText ?? ""));
            }
        }

        public override string ToString()
        {
            var builder = new StringBuilder();
            var width = Math.Max(1, this.MaximumDisplayWidth);
            foreach (var line in new[] { _heading }.Concat(_preOptionsLines))
            {
                AppendWrapped(builder, line, width);
            }
            var column = _options.Count == 0 ? 0 : _options.Max(option => option.Left.Length) + 4;
            foreach (var option in _options)
            {
                if (column >= width)
                {
                    AppendWrapped(builder, option.Left, width);
                    AppendWrapped(builder, option.Right, width);
                }
                else
                {
                    var lines = Wrap(option.Right, width - column);
                    builder.AppendLine((option.Left.PadRight(column) + lines[0]).TrimEnd());
                    foreach (var line in lines.Skip(1))
                    {
                        builder.AppendLine(new string(' ', column) + line);
                    }
                }
                if (this.AdditionalNewLineAfterOption)
                {
                    builder.AppendLine();
                }
            }
            foreach (var line in _postOptionsLines)
            {
                AppendWrapped(builder, line, width);
            }
            return builder.ToString();
        }

        public static implicit operator string(HelpText info)
        {
            return info.ToString();
        }

        private static void AppendWrapped(StringBuilder builder, string text, int width)
        {
            foreach (var line in Wrap(text, width))
            {
                builder.AppendLine(line);
            }
        }

        /// <summary>
        /// Splits the text into lines of at most width characters at word boundaries; a word
        /// longer than width is cut.
        /// </summary>
        private static List<string> Wrap(string text, int width)
        {
            var lines = new List<string>();
            var line = "";
            foreach (var word in (text ?? "").Split(' '))
            {
                var rest = word;
                while (rest.Length > width)
                {
                    if (line.Length > 0)
                    {
                        lines.Add(line);
                        line = "";
                    }
                    lines.Add(rest.Substring(0, width));
                    rest = rest.Substring(width);
                }
                if (line.Length > 0 && line.Length + 1 + rest.Length > width)
                {
                    lines.Add(line);
                    line = rest;
                }
                else
                {
                    line = line.Length > 0 ? line + " " + rest : rest;
                }
            }
            lines.Add(line);
            return lines;
        }
    }
}
