using System;

namespace Jalvaria.DBGhost.Common
{
    /// <summary>
    /// Random text for names of temporary files and keys.
    /// </summary>
    public static class RandomUtil
    {
        /// <summary>
        /// Eight hexadecimal characters from a new Guid: short, and unique enough for file names.
        /// </summary>
        public static string GetShortAlmostUniqueString()
        {
            return Guid.NewGuid().ToString("N").Substring(0, 8);
        }
    }
}
