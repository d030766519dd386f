/*
 * One shared instance holds every wizard choice. Its fields start from the package's installer
 * properties, and the constructor derives the install type from the package's two flags.
 */
using System.Drawing;

namespace BancoDados
{
    /// <summary>
    /// The choices made on the wizard pages, shared by all of them. It starts from the package's
    /// settings.
    /// </summary>
    internal class SelectedDBsSettings
    {
        /// <summary>
        /// Created on first access to SingletonInstance and kept for the rest of the process.
        /// </summary>
        private static SelectedDBsSettings _SingletonInstance;

        internal Rectangle wizardlocation;
        internal InstallerEnums.InstallType InstallType;
        /// <summary>
        /// Field initialisers run before the constructor body, so every connection and new-database
        /// value is read from the package first.
        /// </summary>
        internal string ServerName = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLSERVERNAME);
        internal string Login = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLSERVERLOGIN);
        internal string Password = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLSERVERPASSWORD);
        internal string DatabaseName = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLDATABASENAME);
        internal string DatabaseSize = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLNEWDATABASEFILESIZE);
        internal string DataLocation = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLNEWDATABASEDIRECTORY);
        internal string LogLocation = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLNEWLOGDIRECTORY);
        internal string Collation = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLNEWCOLLATION);
        internal string RecoveryMode = InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLNEWRECOVERYMODE);

        /// <summary>
        /// The custom-scripts flag wins. For example, if both flags are "true", the type is
        /// CustomScriptsOnly. With neither flag set, InstallType keeps the enum's default value.
        /// </summary>
        private SelectedDBsSettings()
        {
            // Flags in the package are "True"/"False", read in any letter case.
            if (InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLCUSTOMSCRIPTSONLY).ToLower() == bool.TrueString.ToLower())
                InstallType = InstallerEnums.InstallType.CustomScriptsOnly;
            // An upgrade builds the package and synchronises the existing database with it.
            if (InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLUPGRADEDATABASE).ToLower() == bool.TrueString.ToLower()
                && InstallType != InstallerEnums.InstallType.CustomScriptsOnly)
                InstallType = InstallerEnums.InstallType.BuildAndSync;
        }

        internal static SelectedDBsSettings SingletonInstance
        {
            get
            {
                if (_SingletonInstance == null)
                    _SingletonInstance = new SelectedDBsSettings();
                return _SingletonInstance;
            }
        }
    }
}
