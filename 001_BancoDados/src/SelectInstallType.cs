/*
 * Wizard page with one radio button per install type; the choice is written to the shared
 * settings.
 */
namespace BancoDados
{
    /// <summary>
    /// Wizard page: what the install does with the package.
    /// </summary>
    internal class SelectInstallType : WizardPage
    {
        public SelectInstallType() : base("How should the package be installed?")
        {
            // A button starts checked when its type matches the current setting, and selecting it
            // stores that type.
            AddChoice("Build the database from the package", settings.InstallType == InstallerEnums.InstallType.BuildOnly, () => settings.InstallType = InstallerEnums.InstallType.BuildOnly);
            AddChoice("Build the package and synchronise the target with it", settings.InstallType == InstallerEnums.InstallType.BuildAndSync, () => settings.InstallType = InstallerEnums.InstallType.BuildAndSync);
            AddChoice("Run the package's custom scripts only", settings.InstallType == InstallerEnums.InstallType.CustomScriptsOnly, () => settings.InstallType = InstallerEnums.InstallType.CustomScriptsOnly);
        }
    }
}
