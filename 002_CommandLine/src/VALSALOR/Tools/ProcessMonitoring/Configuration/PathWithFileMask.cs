using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace VALSALOR.Tools.ProcessMonitoring.Configuration
{
    /// <summary>
    /// A folder and a file mask, given as "folder/mask". A "." folder before the mask
    /// ("folder/./mask") takes in every folder below too. Both / and \ separate folders.
    /// </summary>
    public class PathWithFileMask
    {
        public string Path = string.Empty;
        public string FileMask = string.Empty;
        public bool IncludingSubdirectories;

        /// <summary>
        /// "" leaves the rule off (FileMask stays empty).
        /// </summary>
        public void SetPathWithFileMask(string pathWithFileMask)
        {
            int separator = pathWithFileMask.LastIndexOfAny(new[] { '/', '\\' });
            FileMask = pathWithFileMask.Substring(separator + 1);
            Path = separator < 0 ? string.Empty : pathWithFileMask.Substring(0, separator);
            IncludingSubdirectories = Path == "." || Path.EndsWith("/.") || Path.EndsWith("\\.");
            if (IncludingSubdirectories)
            {
                Path = Path.Substring(0, Path.Length - 1);
            }
            if (Path == string.Empty)
            {
                Path = separator == 0 ? "/" : ".";
            }
        }

        /// <summary>
        /// "folder/mask", or "folder/./mask" with the folders below.
        /// </summary>
        public override string ToString()
        {
            return System.IO.Path.Combine(Path, IncludingSubdirectories ? "." : "", FileMask);
        }

        /// <summary>
        /// The matching files in name order; none while the folder does not exist.
        /// </summary>
        public IEnumerable<string> FindFiles()
        {
            if (FileMask == string.Empty || !Directory.Exists(Path))
            {
                return Enumerable.Empty<string>();
            }
            return Directory.GetFiles(Path, FileMask, IncludingSubdirectories ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly)
                .OrderBy(f => f, StringComparer.Ordinal);
        }
    }
}
