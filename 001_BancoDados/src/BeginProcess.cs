using System.Windows.Forms;
using Jalvaria.DBGhost.CompAndSyncAPI;

namespace BancoDados
{
    /// <summary>
    /// Last wizard page: runs the install and lists its progress.
    /// </summary>
    internal class BeginProcess : WizardPage
    {
        private ListBox _progress = new ListBox();

        public BeginProcess() : base("Install")
        {
            _progress.SetBounds(20, 50, 540, 260);
            Controls.Add(_progress);
        }

        /// <summary>
        /// Runs the install; its result becomes the wizard's ProcessResult (the exit code).
        /// </summary>
        internal void processFinish()
        {
            ((InstallerPlusStart)ParentForm).ProcessResult = Install();
        }

        /// <summary>
        /// Adds one line to the progress list for each status report.
        /// </summary>
        internal void ShowStatus(object sender, InstallStatusEventArgs e)
        {
            _progress.Items.Add(e.Message);
        }

        /// <summary>
        /// The one place where the package is installed with the choices in SelectedDBsSettings,
        /// reporting through ShowStatus. The install steps are not written yet, so it ends as Failed.
        /// </summary>
        private CompAndSync.ProcessStatus Install()
        {
            ShowStatus(this, new InstallStatusEventArgs(settings.InstallType + ": " + settings.DatabaseName + " on " + settings.ServerName));
            ShowStatus(this, new InstallStatusEventArgs("The install steps are not written yet."));
            return CompAndSync.ProcessStatus.Failed;
        }
    }
}
