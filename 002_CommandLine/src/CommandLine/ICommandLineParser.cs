using System.IO;

namespace CommandLine
{
    /// <summary>
    /// Parses a command line into the [Option] fields of an options object.
    /// </summary>
    public interface ICommandLineParser
    {
        /// <summary>
        /// Parses argument array using passed type instance.
        /// </summary>
        bool ParseArguments(string[] args, object options);

        /// <summary>
        /// Parses argument array and writes the help text to passed text writer when help is asked
        /// for or parsing fails.
        /// </summary>
        bool ParseArguments(string[] args, object options, TextWriter helpWriter);
    }
}
