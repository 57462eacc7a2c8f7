#region References

using System;
using System.Data.SqlClient;
using System.Data.SqlTypes;

#endregion

namespace ca.renvolia.EvriBex.extensions
{
    public static class SqlParameterCollectionExtensions
    {
        /// <summary>
        /// Certain SQL data types do not handle null correctly.
        /// This function performs a translate to DBNull values
        /// so that it gets stored correctly.
        /// </summary>
        public static void FixValues(this SqlParameterCollection sqlParams)
        {
            foreach (SqlParameter parm in sqlParams)
            {
                if (parm.Value == null)
                {
                    parm.Value = DBNull.Value;
                }
                else if (parm.Value is DateTime && (DateTime)parm.Value == DateTime.MinValue)
                {
                    parm.Value = SqlDateTime.MinValue;
                }
                else if (parm.Value is bool)
                {
                    parm.Value = Convert.ToByte((bool)parm.Value);
                }
            }
        }
    }
}
