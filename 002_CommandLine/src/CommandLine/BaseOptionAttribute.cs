using System;
using System.Linq;

namespace CommandLine
{
    /// <summary>
    /// Abstract class from which the user's option attribute should derive.
    /// </summary>
    public abstract class BaseOptionAttribute : Attribute
    {
        /// <summary>
        /// Holds at most one character; null means no short name.
        /// </summary>
        private string _shortName;

        /// <summary>
        /// Gets or sets short option name.
        /// </summary>
        public string ShortName
        {
            get
            {
                return this._shortName;
            }
            internal set
            {
                // Names longer than one character are rejected. An empty string is accepted, but
                // HasShortName treats it as absent.
                if (value != null && value.Length > 1)
                {
                    throw new System.ArgumentException("shortName");
                }
                this._shortName = value;
            }
        }
        /// <summary>
        /// Gets or sets long option name.
        /// </summary>
        public string LongName { get; internal set; }
        /// <summary>
        /// Gets or sets help description of the option.
        /// </summary>
        public string HelpText { get; set; }
        /// <summary>
        /// Gets or sets a value indicating wether this option is required.
        /// </summary>
        public virtual bool Required { get; set; }
        /// <summary>
        /// Both checks count an empty name the same as a missing one.
        /// </summary>
        internal bool HasShortName
        {
            get
            {
                return !string.IsNullOrEmpty(this._shortName);
            }
        }
        internal bool HasLongName
        {
            get
            {
                return !string.IsNullOrEmpty(this.LongName);
            }
        }
        protected BaseOptionAttribute()
        {
        }
    }
}
