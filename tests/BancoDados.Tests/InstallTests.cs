using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Jalvaria.DBGhost.CompAndSyncAPI;
using Tests.Shared;
using Xunit;

namespace BancoDados.Tests
{
    /// <summary>
    /// Each install type run through the process page, as the silent form runs it, against the SQL Server
    /// stand-in; what the installer sent is read back from the stand-in's journal.
    /// </summary>
    [Collection("Wizard")]
    public class InstallTests
    {
        /// <summary>
        /// SingletonInstance is one object for the whole process, so each call overwrites what the
        /// previous test set. The method returns the text items of the only ListBox on the
        /// BeginProcess control, and Single throws if there is not exactly one.
        /// </summary>
        private static string[] Install(StandIn standIn, InstallerEnums.InstallType type, string database, out InstallerPlusStart wizard, bool startTwice = false)
        {
            SelectedDBsSettings settings = SelectedDBsSettings.SingletonInstance;
            settings.InstallType = type;
            settings.ServerName = standIn.Server;
            settings.Login = "sa";
            settings.Password = "x";
            settings.DatabaseName = database;
            wizard = new InstallerPlusStart(InstallerEnums.InstallModeType.SilentFormMinControl);
            wizard.Show();
            wizard.ExecuteProcessSilentMode();
            // With startTwice the page is asked to start again right after the silent start and
            // before the wait below. The test that sets it looks for the AlreadyRunningException
            // message among the shown lines.
            if (startTwice) ((BeginProcess)wizard.Controls["BeginProcess"]).processFinish();
            // A ProcessResult of 0 counts as not finished. DoEvents lets messages posted to this
            // thread's form be handled. The one-minute limit keeps a hung run from blocking
            // forever; the ProcessResult asserts then fail.
            DateTime until = DateTime.Now.AddMinutes(1);
            while (wizard.ProcessResult == 0 && DateTime.Now < until)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
            return wizard.Controls["BeginProcess"].Controls.OfType<ListBox>().Single().Items.Cast<string>().ToArray();
        }

        /// <summary>
        /// Each part is searched for from the end of the previous match, so the parts must appear
        /// in this order without overlapping. For "ab cd" with parts "ab", "cd": "ab" is found at
        /// 0, at becomes 2, and "cd" is then found at 3.
        /// </summary>
        private static void InOrder(string journal, params string[] parts)
        {
            int at = 0;
            foreach (string part in parts)
            {
                int found = journal.IndexOf(part, at, StringComparison.Ordinal);
                Assert.True(found >= 0, "'" + part + "' is not in the journal after position " + at + ":\n" + journal);
                at = found + part.Length;
            }
        }

        [Fact]
        public void BuildOnlyCreatesTheDatabaseWithItsSettingsThenRunsTheBatchesInOrder()
        {
            using (StandIn standIn = new StandIn())
            {
                InstallerPlusStart wizard;
                Install(standIn, InstallerEnums.InstallType.BuildOnly, "Shop", out wizard);
                using (wizard)
                {
                    // Journal entries are "-- database: kind" and then the text, joined by
                    // Environment.NewLine, which these strings take to be "\n". CREATE DATABASE
                    // runs under master and the object batches under Shop.
                    InOrder(standIn.Journal,
                        "-- master: batch\nCREATE DATABASE [Shop] ON PRIMARY (NAME = N'Shop', FILENAME = N'/var/opt/mssql/data/Shop.mdf', SIZE = 10MB)" +
                        " LOG ON (NAME = N'Shop_log', FILENAME = N'/var/opt/mssql/data/Shop_log.ldf') COLLATE [SQL_Latin1_General_CP1_CI_AS]\nALTER DATABASE [Shop] SET RECOVERY SIMPLE",
                        "-- Shop: batch\nCREATE TABLE dbo.Customer", "-- Shop: batch\nCREATE VIEW dbo.CustomerOrderTotal", "-- Shop: batch\nCREATE PROCEDURE dbo.AddCustomer");
                    Assert.Equal(CompAndSync.ProcessStatus.Succeeded, wizard.ProcessResult);
                }
            }
        }

        [Fact]
        public void BuildAndSyncBuildsATemporaryDatabaseStopsAtTheLicenceAndDropsIt()
        {
            using (StandIn standIn = new StandIn())
            {
                InstallerPlusStart wizard;
                string[] shown = Install(standIn, InstallerEnums.InstallType.BuildAndSync, "Shop", out wizard);
                using (wizard)
                {
                    string journal = standIn.Journal;
                    // 17 is the length of "CREATE DATABASE [". 13 is "Shop_" (5 characters) plus
                    // eight more, so the name is cut out of the first CREATE DATABASE batch.
                    string temporary = journal.Substring(journal.IndexOf("CREATE DATABASE [", StringComparison.Ordinal) + 17, 13);
                    Assert.StartsWith("Shop_", temporary);
                    InOrder(journal, "-- " + temporary + ": batch\nCREATE TABLE dbo.Customer", "-- " + temporary + ": batch\nCREATE PROCEDURE",
                        "from  \tsysdatabases  where name = @dbName", "@dbName = N'" + temporary + "'");
                    // No batch, call or transaction ran with Shop as the current database, so the
                    // target itself was never touched.
                    Assert.DoesNotContain("-- Shop:", journal);
                    Assert.Contains("CompAndSyncAPI: There does not appear to be a licence for this API.", shown);
                    Assert.Equal(CompAndSync.ProcessStatus.Failed, wizard.ProcessResult);
                }
            }
        }

        [Fact]
        public void CustomScriptsOnlyRunsTheBeforeThenTheAfterSyncScriptAndRefusesASecondStart()
        {
            using (StandIn standIn = new StandIn())
            {
                InstallerPlusStart wizard;
                string[] shown = Install(standIn, InstallerEnums.InstallType.CustomScriptsOnly, "Shop", out wizard, true);
                using (wizard)
                {
                    InOrder(standIn.Journal, "-- Shop: batch\nIF OBJECT_ID('dbo.CustomerReport'", "-- Shop: batch\nIF NOT EXISTS (SELECT 1 FROM dbo.Customer)");
                    Assert.DoesNotContain("CREATE", standIn.Journal);
                    Assert.Contains(new AlreadyRunningException().Message, shown);
                    Assert.Equal(CompAndSync.ProcessStatus.Succeeded, wizard.ProcessResult);
                }
            }
        }

        [Fact]
        public void MissingTargetDatabaseNameFailsOnThePage()
        {
            using (StandIn standIn = new StandIn())
            {
                InstallerPlusStart wizard;
                string[] shown = Install(standIn, InstallerEnums.InstallType.BuildOnly, "", out wizard);
                using (wizard)
                {
                    Assert.Contains(new InstallExceptionTargetDBMissingArgs().Message, shown);
                    Assert.Equal("", standIn.Journal);
                    Assert.Equal(CompAndSync.ProcessStatus.Failed, wizard.ProcessResult);
                }
            }
        }
    }
}
