/*
 * Says whether a SQL Server base type name is a string type or a large-value type.
 */
using System;

namespace Jalvaria.DBGhost.Common
{
    /// <summary>
    /// Classifies SQL Server base data type names.
    /// </summary>
    public static class DBGDataTypes
    {
        public static bool IsDBGBaseDataTypeAStringType(string dataType)
        {
            // The check ignores case, so "NVarChar" counts as a string type. text and ntext appear
            // in both lists.
            return Array.IndexOf(new[] { "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname" }, dataType.ToLowerInvariant()) >= 0;
        }

        public static bool IsDBGBaseDataTypeABlobType(string dataType)
        {
            return Array.IndexOf(new[] { "text", "ntext", "image", "xml", "varbinary" }, dataType.ToLowerInvariant()) >= 0;
        }
    }
}
