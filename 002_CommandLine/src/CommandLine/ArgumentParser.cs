using System;

namespace CommandLine
{
    /// <summary>
    /// Reads one option token, and its value, into the options object.
    /// </summary>
    internal sealed class ArgumentParser
    {
        private readonly string _name;
        private readonly string _value;

        private ArgumentParser(string name, string value)
        {
            _name = name;
            _value = value;
        }

        /// <summary>
        /// A parser for a long option ("--name", "--name=value") or a short one ("-n"); null for
        /// any other token, which is a free value.
        /// </summary>
        public static ArgumentParser Create(string token)
        {
            if (token.StartsWith("--", StringComparison.Ordinal) && token.Length > 2)
            {
                var equals = token.IndexOf('=');
                return equals < 0
                    ? new ArgumentParser(token.Substring(2), null)
                    : new ArgumentParser(token.Substring(2, equals - 2), token.Substring(equals + 1));
            }
            if (token.Length == 2 && token[0] == '-' && token[1] != '-')
            {
                return new ArgumentParser(token.Substring(1), null);
            }
            return null;
        }

        /// <summary>
        /// Sets the option's field from the value after "=" or from the next token. Stop for an
        /// unknown option, a missing value or a value that does not convert.
        /// </summary>
        public ParserState Parse(StringArrayEnumerator argumentEnumerator, OptionMap map, object options)
        {
            var option = map[_name];
            if (option == null)
            {
                return ParserState.Stop;
            }
            if (option.IsBoolean)
            {
                option.SetSwitch(options);
                return ParserState.Success;
            }
            if (_value != null)
            {
                return option.SetValue(_value, options) ? ParserState.Success : ParserState.Stop;
            }
            var next = argumentEnumerator.Next;
            if (next == null || Create(next) != null)
            {
                return ParserState.Stop;
            }
            return option.SetValue(next, options) ? ParserState.Success | ParserState.MoveOnNextToken : ParserState.Stop;
        }

        public static bool CompareShort(string argument, string option, bool caseSensitive)
        {
            return string.Equals(argument, "-" + option, Comparison(caseSensitive));
        }

        public static bool CompareLong(string argument, string option, bool caseSensitive)
        {
            return string.Equals(argument, "--" + option, Comparison(caseSensitive));
        }

        private static StringComparison Comparison(bool caseSensitive)
        {
            return caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
        }
    }
}
