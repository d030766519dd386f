/*
 * Checks that the options document the wizard loads is parsed into PackagerOptions, and that the
 * constructor throws InstallerException when a required element is removed from that same
 * document.
 */
using Xunit;

namespace BancoDados.Tests
{
    [Collection("Wizard")]
    public class PackagerOptionsTests
    {
        [Fact]
        public void WizardReadsThePackagesOptionsDocument()
        {
            using (InstallerPlusStart wizard = new InstallerPlusStart(false))
            {
                PackagerOptions options = wizard.syncOptions;

                Assert.True(options.DoNotDropTables);
                Assert.False(options.CheckLogins);
                Assert.Equal("1.0", options.InstallerVersion);
            }
        }

        [Fact]
        public void MissingRequiredElementGivesInstallerException()
        {
            // Only the BackupTarget element is removed; the rest is the document the wizard reads.
            string xml = InstallerResource.GetInstallerProperty(InstallerConstants.SyncSettings).Replace("<BackupTarget>False</BackupTarget>", "");

            Assert.Throws<InstallerException>(() => new PackagerOptions(xml));
        }
    }
}
