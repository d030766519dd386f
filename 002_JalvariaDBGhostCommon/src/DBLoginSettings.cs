namespace Jalvaria.DBGhost.Common
{
    /// <summary>
    /// The server, login and database that one SQLFunctions call connects to.
    /// </summary>
    public class DBLoginSettings
    {
        public DBLoginSettings(string server, string userName, string password, string dbName, bool isAzure)
        {
            DBServer = server;
            DBUserName = userName;
            DBPassword = password;
            DBName = dbName;
        }

        public string DBServer { get; private set; }
        public string DBUserName { get; private set; }
        public string DBPassword { get; private set; }
        public string DBName { get; private set; }
    }
}
