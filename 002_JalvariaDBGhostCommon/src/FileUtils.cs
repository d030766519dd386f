using System.IO;
using System.Reflection;

namespace Jalvaria.DBGhost.Common
{
    /// <summary>
    /// File and assembly helpers.
    /// </summary>
    public static class FileUtils
    {
        /// <summary>
        /// An output file given without a root is taken relative to the folder of the settings file it
        /// was read from; a rooted path, or a path with no settings file to go by, is returned unchanged.
        /// </summary>
        public static string ResolveOutputFilePath(string path, string selectionsFileName)
        {
            if (string.IsNullOrEmpty(path) || Path.IsPathRooted(path) || string.IsNullOrEmpty(selectionsFileName)) return path;
            return Path.Combine(Path.GetDirectoryName(selectionsFileName), path);
        }

        /// <summary>
        /// The name and version of the program that is running, or of this library when there is no
        /// entry assembly (a host that is not a managed program), so it is never null.
        /// </summary>
        public static AssemblyName GetSanitizedEntryAssemblyName()
        {
            return (Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly()).GetName();
        }
    }
}
