using System;

namespace CommandLine
{
    /// <summary>
    /// Marks the List&lt;string&gt; field that receives the free values of the command line.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = true)]
    public sealed class ValueListAttribute : Attribute
    {
        /// <summary>
        /// Gets or sets the most values the list takes; -1 for no limit.
        /// </summary>
        public int MaximumElements { get; set; } = -1;
    }
}
