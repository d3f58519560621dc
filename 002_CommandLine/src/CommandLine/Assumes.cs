/*
 * Throws ArgumentNullException naming the parameter when a reference-type argument is null, and
 * returns otherwise.
 */
using System;

namespace CommandLine
{
    /// <summary>
    /// Argument checks.
    /// </summary>
    internal static class Assumes
    {
        public static void NotNull<T>(T value, string paramName) where T : class
        {
            if (value == null)
            {
                throw new ArgumentNullException(paramName);
            }
        }
    }
}
