/*
 * Reads POS settings from a local SQL Server database and turns them into values the rest of the
 * program uses. Each query method opens its own connection, runs a statement from
 * __SQL_Statements, and keeps the s_value of the last row that has a non-null value in that
 * column. GetActivePOSInterface maps the text code from GetInterfaceSubtype to a POSInterfaces
 * value, and the two port readers parse their text into integers.
 */
using System;
using System.Data.SqlClient;
using ca.renvolia.EvriBex.extensions ;
using ca.renvolia.POS;

namespace ca.renvolia.POSConnect
{
    class DBConnector
    {
        /// <summary>
        /// The one connection string used by every query here; it names a LocalDB instance.
        /// </summary>
        private const string _dbConnectString_LocalDB = @"Data Source=(localdb)\.\paylinqexpress;Initial Catalog=PayLinqDB;Persist Security Info=True;User ID=DB_USER_PLACEHOLDER;Password=DB_PASSWORD_PLACEHOLDER";
        /// <summary>
        /// Any exception while connecting or reading returns an empty string, so callers cannot
        /// tell a failed read from a missing setting.
        /// </summary>
        static internal string GetInterfaceSubtype()
        {
            string posInterfaceIS = string.Empty;
            try
            {
                using (SqlConnection con = new SqlConnection(_dbConnectString_LocalDB))
                {
                    con.Open();
                    using (SqlCommand cmd = new SqlCommand(__SQL_Statements.GetActivePOSInterface, con))
                    {
                        using (SqlDataReader rdr = cmd.ExecuteReader())
                        {
                            // Each matching row overwrites the result, so when several rows come
                            // back the last non-null one wins.
                            while (rdr.Read())
                            {
                                if (rdr.ColumnExistsNotNull("s_value"))
                                    posInterfaceIS = (string)(rdr["s_value"]);

                            }
                        }
                    }
                }
            }
            catch (Exception) { return string.Empty; }
            return posInterfaceIS;
        }
        static internal POSInterfaces GetActivePOSInterface()
        {
            string posInterfaceIS = string.Empty;
            try
            {
                posInterfaceIS = GetInterfaceSubtype();
                // Matching is exact and case-sensitive: "pixel", or the empty string from a failed
                // read, gives Undefined. Some codes share a target, so "BRIVIVO", "UNIVERSAL" and
                // "RMPOS" all give IngenicoPAT.
                switch (posInterfaceIS)
                {
                    case ("JALSALIX"):
                    case ("PIXEL"):
                        return POSInterfaces.JalsaLixPOS;
                    case ("SIMP"):
                        return POSInterfaces.MaitreD;
                    case ("STD"):
                        return POSInterfaces.RenvoliaIP;
                    case ("BRIVIVO"):
                    case ("UNIVERSAL"):
                    case ("RMPOS"):
                        return POSInterfaces.IngenicoPAT;
                    default:
                        return POSInterfaces.Undefined;
                }

            }
            catch (Exception) { return POSInterfaces.Undefined; }
        }
        /// <summary>
        /// Unlike GetInterfaceSubtype, this method does not catch connection or query errors, so
        /// they reach the caller.
        /// </summary>
        static internal int GetPOSConnectListenerPort()
        {
            int posConnectListenerPortReturnInt = 0;
            using (SqlConnection con = new SqlConnection(_dbConnectString_LocalDB))
            {
                con.Open();
                using (SqlCommand cmd = new SqlCommand(__SQL_Statements.GetPOSConnectListenerPort, con))
                {
                    using (SqlDataReader rdr = cmd.ExecuteReader())
                    {
                        while (rdr.Read())
                        {
                            // TryParse sets the result to 0 on failure, so "8080" gives 8080 but
                            // "80a" gives 0, even overwriting a good value from an earlier row.
                            if (rdr.ColumnExistsNotNull("s_value"))
                                int.TryParse((string)(rdr["s_value"]), out posConnectListenerPortReturnInt);
                        }
                    }
                }
            }
            return posConnectListenerPortReturnInt;
        }
        /// <summary>
        /// Works like GetPOSConnectListenerPort with a different statement: errors reach the
        /// caller, and a missing or unparsable value leaves 0.
        /// </summary>
        static internal int GetRenvoliaServicePort()
        {
            int RenvoliaServicePortReturnInt = 0;
            using (SqlConnection con = new SqlConnection(_dbConnectString_LocalDB))
            {
                con.Open();
                using (SqlCommand cmd = new SqlCommand(__SQL_Statements.GetRenvoliaServicePort, con))
                {
                    using (SqlDataReader rdr = cmd.ExecuteReader())
                    {
                        while (rdr.Read())
                        {
                            if (rdr.ColumnExistsNotNull("s_value"))
                                int.TryParse((string)(rdr["s_value"]), out RenvoliaServicePortReturnInt);
                        }
                    }
                }
            }
            return RenvoliaServicePortReturnInt;
        }
    }
}
