/*
 * Groups the installer's enumerations (batch kinds, install modes, trace flags, install and
 * selection types, result states and server versions), nested in one class so they are referenced
 * as InstallerEnums.X.
 */
using System;

namespace BancoDados
{
    internal class InstallerEnums
    {
        public enum BatchType
        {
            Schema,
            BeforeSync,
            AfterSync
        }
        internal enum InstallModeType
        {
            /// <summary>
            /// As the first member, None is the default value, so InstallerPlusStart._SilentMode
            /// starts as None.
            /// </summary>
            None,
            Command,
            SilentForm,
            SilentFormMinControl,
            FormFullControl
        }
        /// <summary>
        /// Flags values combine by bitwise OR, so Error | Warning is 6; Off, which is 0, means no
        /// bits are set.
        /// </summary>
        [Flags()]
        internal enum TraceTypes : int
        {
            Off = 0,
            InOut = 1,
            Error = 2,
            Warning = 4,
            Info = 8,
            IncludeThreadName = 128,
            IncludeThreadHash = 256,
            Verbose = 512,
        }
        internal enum InstallType
        {
            BuildOnly, BuildAndSync, CustomScriptsOnly
        }
        
        internal enum SelectionType
        {
            UpgradeDatabase, NewDatabase, None
        }

        internal enum ResultState
        {
            PreProcess, ProcessSuccess, ProcessFail, ProcessAttention, ProcessSuccessNoDiff, ProcessCancelled
        }
        internal enum SQLVersion
        {
            SQL2000, SQL2005
        }
        public InstallerEnums()
        {

        }
    }
}
