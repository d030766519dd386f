/*
 * A wizard form that assembles its step controls according to how the install was started, and
 * runs the install through the BeginProcess step. The interactive constructors add either two
 * steps (custom scripts only) or four, while the silent constructor adds only BeginProcess and
 * stores the mode. ExecuteProcessSilentMode runs that step's processFinish at most once, guarded
 * by IsActivated. It is reached on the first Activated event in SilentForm mode, and on the first
 * Finish otherwise. Package sync options are loaded lazily from the installer resource.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using static Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync;

namespace BancoDados
{
	public partial class InstallerPlusStart : WizardForm
	{
        private const string BeginProcessControl = "BeginProcess";
        private bool IsActivated = false;
        private string _PreviousControl = string.Empty;
        private string _CurrentControl = string.Empty;
        private InstallerEnums.InstallModeType _SilentMode;
        private bool _SilentModeWithMinControl;
        private PackagerOptions _SyncOptions;
        private Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.ProcessStatus _processResult;
		public InstallerPlusStart()
		{
			InitializeComponent();
		}

        internal InstallerPlusStart(bool IsCustomScriptOnly)
        {
            InitializeComponent();
            if (IsCustomScriptOnly)
            {
                Controls.AddRange(new Control[] { new SelectNewDBTarget(), new BeginProcess() });
            }
            else
            {
                Controls.AddRange(new Control[] {
				new SelectInstallType(),new SelectNewDBTarget(),new SelectNewDatabaseSettings(), new BeginProcess()});
            }
            // Stores the form's bounds in the shared settings singleton, after InitializeComponent
            // has sized the form.
            SelectedDBsSettings.SingletonInstance.wizardlocation = this.Bounds;
        }
        internal InstallerPlusStart(InstallerEnums.InstallModeType silentmode)
        {
            InitializeComponent();
            Controls.AddRange(new Control[] { new BeginProcess() });
            _SilentMode = silentmode;
            SelectedDBsSettings.SingletonInstance.wizardlocation = this.Bounds; 
        }

        internal void ExecuteProcessSilentMode()
        {
            if (!this.IsActivated)
            {
                // Set before running so that later Activated events, raised each time the form
                // regains focus, do not start the process again; it stays true even if no
                // BeginProcess control is found.
                IsActivated = true;
                foreach (Control c in this.Controls)
                {
                    // The step is found by its Name, so the BeginProcess control's Name must equal
                    // this constant.
                    if (c.Name == BeginProcessControl)
                    {
                        ((BeginProcess)c).processFinish();
                        break;
                    }
                }
            }
        }
        internal string PreviousControl
        {
            set
            {
                _PreviousControl = value;
            }
            get
            {
                return _PreviousControl;
            }
        }

        internal string CurrentControl
        {
            set
            {
                _CurrentControl = value;
            }
            get
            {
                return _CurrentControl;
            }
        }

        internal bool SilentModeWithMinControl
        {
            get
            {
                return _SilentModeWithMinControl;
            }
            set
            {
                _SilentModeWithMinControl = value;
            }
        }

        internal InstallerEnums.InstallModeType SilentMode
        {
            get
            {
                return _SilentMode;
            }
            set
            {
                _SilentMode = value;
            }

        }

        private void InstallerPlusStart_Activated(object sender, EventArgs e)
        {
            // Only SilentForm starts by itself; SilentFormMinControl and the other modes wait for
            // Finish.
            if (SilentMode == InstallerEnums.InstallModeType.SilentForm)
            {
                ExecuteProcessSilentMode();

            }
        }

        /// <summary>
        /// The first Finish runs the process (once, as in silent mode); the next one closes the wizard.
        /// </summary>
        protected override void OnFinish()
        {
            // In SilentForm mode, activation has already set IsActivated, so Finish there closes
            // the wizard at once.
            if (IsActivated)
                base.OnFinish();
            else
                ExecuteProcessSilentMode();
        }

        /// <summary>
        /// When the setting is missing, GetInstallerProperty returns an empty string, which is
        /// passed to PackagerOptions unchanged.
        /// </summary>
        internal PackagerOptions syncOptions
        {
            get
            {
                // Read once, from the package's CompAndSyncSettings document.
                if (_SyncOptions == null)
                    _SyncOptions = new PackagerOptions(InstallerResource.GetInstallerProperty(InstallerConstants.SyncSettings));
                return _SyncOptions;
            }
        }
        public Jalvaria.DBGhost.CompAndSyncAPI.CompAndSync.ProcessStatus ProcessResult
        {
            get { return _processResult; }
            set { _processResult = value; }
        }
    }
}
