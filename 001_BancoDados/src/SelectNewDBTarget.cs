namespace BancoDados
{
    /// <summary>
    /// Wizard page: the target server and database.
    /// An empty login and password mean Windows authentication.
    /// </summary>
    internal class SelectNewDBTarget : WizardPage
    {
        public SelectNewDBTarget() : base("Target server and database")
        {
            AddTextBox("Server", settings.ServerName, value => settings.ServerName = value);
            AddTextBox("SQL login", settings.Login, value => settings.Login = value);
            AddTextBox("Password", settings.Password, value => settings.Password = value).UseSystemPasswordChar = true;
            AddTextBox("Database name", settings.DatabaseName, value => settings.DatabaseName = value);
        }
    }
}
