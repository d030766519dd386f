/*
 * Clicks through the wizard with its own buttons and checks the order of the pages and that Finish
 * is visible on the last page.
 */
using System.Collections.Generic;
using Xunit;

namespace BancoDados.Tests
{
    [Collection("Wizard")]
    public class WizardTests
    {
        [Fact]
        public void NextWalksThePagesInOrderAndBackReturns()
        {
            using (InstallerPlusStart wizard = new InstallerPlusStart(false))
            {
                wizard.Show();
                List<string> pages = new List<string> { wizard.CurrentControl };
                for (int i = 0; i < 3; i++)
                {
                    wizard._nextButton.PerformClick();
                    pages.Add(wizard.CurrentControl);
                }
                Assert.Equal(new[] { "SelectInstallType", "SelectNewDBTarget", "SelectNewDatabaseSettings", "BeginProcess" }, pages);
                Assert.True(wizard._finishButton.Visible);

                // Back returns to the previous page and records the page it left as
                // PreviousControl, which here is BeginProcess.
                wizard._backButton.PerformClick();
                Assert.Equal("SelectNewDatabaseSettings", wizard.CurrentControl);
                Assert.Equal("BeginProcess", wizard.PreviousControl);
            }
        }
    }
}
