/*
 * Wizard page for the size, folders, collation and recovery model that CreateDatabaseSql uses when
 * creating a new database.
 */
using System.Windows.Forms;

namespace BancoDados
{
    /// <summary>
    /// Wizard page: how a new database is created, starting from the package's NEW_* settings.
    /// </summary>
    internal class SelectNewDatabaseSettings : WizardPage
    {
        public SelectNewDatabaseSettings() : base("New database settings")
        {
            AddTextBox("Size (MB)", settings.DatabaseSize, value => settings.DatabaseSize = value);
            AddTextBox("Data file folder", settings.DataLocation, value => settings.DataLocation = value);
            AddTextBox("Log file folder", settings.LogLocation, value => settings.LogLocation = value);
            AddTextBox("Collation", settings.Collation, value => settings.Collation = value);
            ComboBox recovery = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
            recovery.Items.AddRange(new object[] { "FULL", "BULK_LOGGED", "SIMPLE" });
            // SelectedItem is set before the handler is attached, so the initial value is not
            // written back. A value outside the three names leaves nothing selected.
            recovery.SelectedItem = settings.RecoveryMode;
            recovery.SelectedIndexChanged += delegate { settings.RecoveryMode = (string)recovery.SelectedItem; };
            AddRow("Recovery model", recovery);
        }
    }
}
