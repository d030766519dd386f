namespace Jalvaria.DBGhost.Common
{
    /// <summary>
    /// A user table and its row count, as read by SQLFunctions.GetStaticDataTables.
    /// </summary>
    public class DbTable
    {
        public DbTable(string schema, string name, long rows)
        {
            FullName = schema + "." + name;
            Rows = rows;
        }

        public string FullName { get; private set; }
        public long Rows { get; private set; }
    }
}
