using System;

namespace CommandLine
{
    /// <summary>
    /// Binds a field of the options object to a command line option.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = true)]
    public sealed class OptionAttribute : BaseOptionAttribute
    {
        /// <summary>
        /// Initialize a new instance of the <see cref="OptionAttribute"/> class; either name may
        /// be null.
        /// </summary>
        public OptionAttribute(string shortName, string longName)
        {
            this.ShortName = shortName;
            this.LongName = longName;
        }
        /// <summary>
        /// Gets or sets the set of options of which at most one may be given when the parser's
        /// settings ask for MutuallyExclusive; null for none.
        /// </summary>
        public string MutuallyExclusiveSet { get; set; }
    }
}
