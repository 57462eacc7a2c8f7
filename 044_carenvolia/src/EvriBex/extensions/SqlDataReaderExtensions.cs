/*
 * Adds two reader checks. HasColumn returns false for a null reader or a blank name, and otherwise
 * requires exactly one schema-table row whose ColumnName matches. ColumnExistsNotNull also
 * requires that the column's value is not DBNull.
 */
#region References

using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

#endregion

namespace ca.renvolia.EvriBex.extensions
{
    public static class SqlDataReaderExtensions
    {
        public static bool HasColumn(this SqlDataReader sqlDr, string columnName)
        {
            return !((sqlDr == null) || columnName.Trim().Equals(string.Empty)) &&
                sqlDr.GetSchemaTable().Select("ColumnName = '" + columnName.Replace("'", "''") + "'").Count() == 1;
        }

        public static bool ColumnExistsNotNull(this SqlDataReader sqlDr, string columnName)
        {
            return sqlDr.HasColumn(columnName) && (sqlDr[columnName] != DBNull.Value);
        }
    }
}
