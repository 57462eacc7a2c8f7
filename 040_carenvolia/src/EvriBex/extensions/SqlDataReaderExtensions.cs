/*
 * Checks a data reader's schema for a named column, and whether the current row holds a non-null
 * value in it.
 */
using System;
using System.Data.SqlClient;
using System.Linq;

namespace ca.renvolia.EvriBex.extensions
{
    /// <summary>
    /// extension methods to properly manage nulls
    /// </summary>
    public static class SqlDataReaderExtensions
    {
        public static Boolean HasColumn(this SqlDataReader sqlDr, String columnName)
        {
            if (sqlDr == null || columnName.Trim().Equals(String.Empty))
            {
                return false;
            }

            // Single quotes are doubled for the DataTable filter syntax, and exactly one matching
            // schema row is required.
            return sqlDr.GetSchemaTable().Select("ColumnName = '" + columnName.Replace("'", "''") + "'").Count() == 1;
        }

        public static Boolean ColumnExistsNotNull(this SqlDataReader sqlDr, String columnName)
        {
            return sqlDr.HasColumn(columnName) && !(sqlDr[columnName] == DBNull.Value);
        }
    }
}
