/*
 * Installer exception carrying a message and the exception it wraps.
 */
using System;

namespace BancoDados
{
    internal class InstallerException : ApplicationException
    {
        internal InstallerException(string message, Exception inner) : base(message, inner) { }
    }
}
