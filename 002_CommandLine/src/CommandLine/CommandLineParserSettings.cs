using System.IO;

namespace CommandLine
{
    /// <summary>
    /// Settings of a <see cref="CommandLineParser"/>.
    /// </summary>
    public class CommandLineParserSettings
    {
        /// <summary>
        /// Gets or sets whether option names are compared with case. True by default.
        /// </summary>
        public bool CaseSensitive { get; set; } = true;
        /// <summary>
        /// Gets or sets whether two options of one MutuallyExclusiveSet make parsing fail.
        /// </summary>
        public bool MutuallyExclusive { get; set; }
        /// <summary>
        /// Gets or sets the writer that receives the help text; null writes none.
        /// </summary>
        public TextWriter HelpWriter { get; set; }
    }
}
