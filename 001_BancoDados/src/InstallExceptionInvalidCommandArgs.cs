/*
 * Defines the installer's application exceptions, each with fixed English message text: bad
 * command-line arguments, a missing target database, and a second start of an asynchronous
 * operation while one is already running.
 */
using System;

namespace BancoDados
{
    internal class InstallExceptionInvalidCommandArgs : ApplicationException
    {
        internal InstallExceptionInvalidCommandArgs() : base("Invalid command start arguments, see Help file for how to use command line parameters") { }
        /// <summary>
        /// The offending argument is quoted inside the message, so "-x" yields "Invalid command
        /// start arguments: '-x', see Help file for how to use command line parameters".
        /// </summary>
        internal InstallExceptionInvalidCommandArgs(string parameter) : base("Invalid command start arguments: '" + parameter + "', see Help file for how to use command line parameters") { }
    }

    internal class InstallExceptionTargetDBMissingArgs : ApplicationException
    {
        internal InstallExceptionTargetDBMissingArgs() : base("Target Database missing, ensure Target database name and settings provided is correct") { }
        internal InstallExceptionTargetDBMissingArgs(string parameter) : base("Target Database'" + parameter + "', missing, ensure Target database name and settings provided is correct") { }
    }
	internal class AlreadyRunningException : ApplicationException
	{
		internal AlreadyRunningException() : base("Asynchronous operation already running") { }
	}
}
