using System;
using System.Diagnostics;

namespace BancoDados.Library.TraceManager
{
    /// <summary>
    /// Writes the installer's trace messages to the trace listeners, with the TraceTypes level as
    /// the category.
    /// </summary>
    internal static class SmartTrace
    {
        internal static void TraceInfo(string message)
        {
            Trace.WriteLine(message, InstallerEnums.TraceTypes.Info.ToString());
        }

        internal static void TraceError(Exception e)
        {
            Trace.WriteLine(e.ToString(), InstallerEnums.TraceTypes.Error.ToString());
        }
    }
}
