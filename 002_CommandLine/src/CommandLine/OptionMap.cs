using System;
using System.Collections.Generic;
using System.Linq;

namespace CommandLine
{
    /// <summary>
    /// The options of an options type by name, and the rules between them.
    /// </summary>
    internal sealed class OptionMap
    {
        private readonly CommandLineParserSettings _settings;
        private readonly List<OptionInfo> _options = new List<OptionInfo>();
        private readonly Dictionary<string, OptionInfo> _names;

        public OptionMap(CommandLineParserSettings settings)
        {
            _settings = settings;
            _names = new Dictionary<string, OptionInfo>(
                settings.CaseSensitive ? StringComparer.Ordinal : StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The option of that short or long name, or null.
        /// </summary>
        public OptionInfo this[string name]
        {
            get
            {
                OptionInfo option;
                return _names.TryGetValue(name, out option) ? option : null;
            }
        }

        public void Add(OptionInfo option)
        {
            _options.Add(option);
            if (option.Attribute.HasShortName)
            {
                _names[option.Attribute.ShortName] = option;
            }
            if (option.Attribute.HasLongName)
            {
                _names[option.Attribute.LongName] = option;
            }
        }

        /// <summary>
        /// False when a Required option was not given, or, with MutuallyExclusive set, when two
        /// options of one MutuallyExclusiveSet were given.
        /// </summary>
        public bool EnforceRules()
        {
            if (_options.Any(option => option.Attribute.Required && !option.IsDefined))
            {
                return false;
            }
            return !_settings.MutuallyExclusive || !_options
                .Where(option => option.IsDefined && option.Attribute.MutuallyExclusiveSet != null)
                .GroupBy(option => option.Attribute.MutuallyExclusiveSet)
                .Any(set => set.Count() > 1);
        }
    }
}
