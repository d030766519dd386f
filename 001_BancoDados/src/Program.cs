/*
 * Entry point: picks the wizard or a command-line mode, runs the form, and returns its
 * ProcessResult as the exit code.
 */
using System;
using System.Windows.Forms;
using Jalvaria.DBGhost.CompAndSyncAPI;

namespace BancoDados
{
    internal static class Program
    {
        /// <summary>
        /// No argument starts the wizard; an argument naming an InstallModeType starts that mode.
        /// The process result is the exit code.
        /// </summary>
        [STAThread]
        private static int Main(string[] args)
        {
            Application.EnableVisualStyles();
            InstallerPlusStart form;
            try
            {
                // With no argument, the wizard opens, and the flag tells it whether the package is
                // set to custom scripts only. Otherwise args[0] must match an InstallModeType name
                // exactly, case included.
                if (args.Length == 0)
                    form = new InstallerPlusStart(SelectedDBsSettings.SingletonInstance.InstallType == InstallerEnums.InstallType.CustomScriptsOnly);
                else if (Enum.IsDefined(typeof(InstallerEnums.InstallModeType), args[0]))
                    form = new InstallerPlusStart((InstallerEnums.InstallModeType)Enum.Parse(typeof(InstallerEnums.InstallModeType), args[0]));
                else
                    throw new InstallExceptionInvalidCommandArgs(args[0]);
            }
            catch (InstallExceptionInvalidCommandArgs e)
            {
                MessageBox.Show(e.Message, "BancoDados", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // An unknown argument shows an error box and exits with Failed, without opening
                // the form.
                return (int)CompAndSync.ProcessStatus.Failed;
            }
            Application.Run(form);
            return (int)form.ProcessResult;
        }
    }
}
