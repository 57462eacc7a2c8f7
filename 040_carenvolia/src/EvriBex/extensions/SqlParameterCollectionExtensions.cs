using System;
using System.Data.SqlClient;
using System.Data.SqlTypes;

namespace ca.renvolia.EvriBex.extensions
{
    /// <summary>
    /// provides a mechanism to "fix" sql parameter requirements and remove unmerited errors
    /// </summary>
    public static class SqlParameterCollectionExtensions
    {
        /// <summary>
        /// corrects discrepancies between .net library and database
        /// </summary>
        /// <param name="sqlParams"></param>
        public static void FixValues(this SqlParameterCollection sqlParams)
        {
            // This changes the parameters in place, so call it once the values are assigned and
            // before running the command.
            foreach (SqlParameter sqlParam in sqlParams)
            {
                // A null value would otherwise leave the parameter without a value to send, while
                // DBNull sends SQL NULL.
                if (sqlParam.Value == null)
                {
                    // if parameter value is null, convert to DBNull
                    sqlParam.Value = DBNull.Value;

                }
                else if (sqlParam.Value is DateTime && (DateTime)sqlParam.Value == DateTime.MinValue)
                {
                    // fixes the dateminvalue issue as .net allows a *wider* min value
                    sqlParam.Value = SqlDateTime.MinValue;
                }
                else if (sqlParam.Value is Boolean)
                {
                    // database requires bits not just boolean values
                    sqlParam.Value = Convert.ToByte(sqlParam.Value);
                }
            }
        }
    }
}
