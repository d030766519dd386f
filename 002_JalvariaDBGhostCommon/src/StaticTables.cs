namespace Jalvaria.DBGhost.Common
{
    /// <summary>
    /// A source table matched with the target table of the same name ("" and 0 rows where a side has none).
    /// </summary>
    public class StaticTables
    {
        public StaticTables(string source, long sourceRows, string target, long targetRows)
        {
            Target = target;
            TargetRows = targetRows;
        }

        public string Target { get; set; }
        public long TargetRows { get; set; }
    }
}
