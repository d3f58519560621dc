using System;
using System.Globalization;
using System.Reflection;

namespace CommandLine
{
    /// <summary>
    /// One [Option] field of the options type.
    /// </summary>
    internal sealed class OptionInfo
    {
        private readonly FieldInfo _field;

        public OptionInfo(OptionAttribute attribute, FieldInfo field)
        {
            this.Attribute = attribute;
            _field = field;
        }

        public OptionAttribute Attribute { get; private set; }

        /// <summary>
        /// Gets whether the option was given on the command line.
        /// </summary>
        public bool IsDefined { get; private set; }

        public bool IsBoolean
        {
            get { return _field.FieldType == typeof(bool); }
        }

        /// <summary>
        /// A map of the options type's [Option] fields by short and by long name, with case as
        /// the settings say.
        /// </summary>
        public static OptionMap CreateMap(object target, CommandLineParserSettings settings)
        {
            var map = new OptionMap(settings);
            foreach (var option in ReflectionUtil.RetrieveFields<OptionAttribute>(target))
            {
                map.Add(new OptionInfo(option.Right, option.Left));
            }
            return map;
        }

        /// <summary>
        /// Sets the field from the value converted to its type with the invariant culture; false
        /// when the value does not convert.
        /// </summary>
        public bool SetValue(string value, object options)
        {
            try
            {
                _field.SetValue(options, Convert.ChangeType(value, _field.FieldType, CultureInfo.InvariantCulture));
            }
            catch (Exception ex) when (ex is FormatException || ex is OverflowException || ex is InvalidCastException)
            {
                return false;
            }
            this.IsDefined = true;
            return true;
        }

        /// <summary>
        /// A bool option is set true by its name alone.
        /// </summary>
        public void SetSwitch(object options)
        {
            _field.SetValue(options, true);
            this.IsDefined = true;
        }
    }
}
