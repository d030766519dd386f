// Stand-in for the licence mechanism, which cannot be had here. It always refuses:
// Allowed.API is a constant False and nothing (key, setting, date, argument or class) can make it True.
using System;

namespace Jalvaria.DBGhost.Features
{
    public static class Allowed
    {
        public static bool API { get { return false; } }
    }

    public class LicenseFeatureException : Exception
    {
        public LicenseFeatureException(string message) : base(message) { }
    }
}
