using System;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Reflection;
using System.IO;
using System.Xml;

namespace ca.renvolia.torsanor
{
    public static class DB
	{
        /// <summary>
        /// {0} receives either an underscore plus the client number or nothing, which selects
        /// PayLinqDB_&lt;ClientNo&gt; or PayLinqDB.
        /// </summary>
        private static string __DBCONNECTIONSTRING_SQLEXPRESS = "Data Source=" + Environment.MachineName + "\\PAYLINQEXPRESS;Initial Catalog=PayLinqDB{0};User ID=AppDbUser;Password=<db-password>;Connection Timeout=30;";
        private const string __DBCONNECTIONSTRING_LOCALDB = "Server=(LocalDB)\\.\\PayLinqExpress;Integrated Security=false;Initial Catalog=PayLinqDB;User ID=AppDbUser;Password=<db-password>;Connection Timeout=30;";
        /// <summary>
        /// Cached for the whole process once it has been read, so later changes to AppConfig.mireno
        /// are ignored until restart.
        /// </summary>
        private static string __CLOUDINSTANCEID = string.Empty;

        #region Public Properties

        /// <summary>
        /// Gets a SQL Connection to the configured database
        /// </summary>
        public static SqlConnection DBConnection
        {
            // Each read returns a new, already opened connection. The caller owns it and must
            // dispose it.
            get { return GetDBConnection(); }
        }

        #endregion Public Properties


        #region Private Methods

        /// <summary>
        /// Creates a SQL Connection to the local database.
        /// </summary>
        /// <returns>A valid SQL Connection</returns>
        private static SqlConnection GetDBConnection()
        {
            string connectionString = string.Empty;

            // Get SQL connection string using current environment
            try
            {
                string appPath = (Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));

                // Checks are made in priority order: AppConfig.mireno first, then the sqlexp.d
                // marker, then LocalDB.
                if (File.Exists(Path.Combine(appPath, "AppConfig.mireno")))
                {
                    // When the file lacks ClientNo, the ID stays empty and the file is parsed
                    // again on every connection.
                    if (String.IsNullOrWhiteSpace(__CLOUDINSTANCEID))
                    {   //ID is empty, try to read it from AppConfig.mireno
                        try
                        {
                            string appConfig = File.ReadAllText(System.IO.Path.Combine(appPath, "AppConfig.mireno"));
                            XmlDocument xDoc = new XmlDocument();
                            xDoc.InnerXml = appConfig;
                            if (xDoc["Config"] != null && xDoc["Config"]["ClientNo"] != null)
                            {
                                __CLOUDINSTANCEID = xDoc["Config"]["ClientNo"].InnerText;
                            }
                        }
                        catch (Exception)
                        { }
                    }
                    // With an empty ID this still adds the underscore, giving catalog PayLinqDB_.
                    connectionString = String.Format(__DBCONNECTIONSTRING_SQLEXPRESS, "_" + __CLOUDINSTANCEID);
                }
                else if (File.Exists(Path.Combine(appPath, "sqlexp.d")))
                {
                    connectionString = String.Format(__DBCONNECTIONSTRING_SQLEXPRESS, string.Empty);
                }
                else
                {
                    connectionString = __DBCONNECTIONSTRING_LOCALDB;
                }

                // And create connection from the string
                SqlConnection dbConnection = new SqlConnection(connectionString);

                // Open for business
                dbConnection.Open();

                return dbConnection;
            }
            catch (Exception ex)
            {
                PayLTool.PayLLogger.WriteLog(PayLTool.PayLLogger.LogType.ERROR, ex);
                // The original exception is logged but not passed on as the inner exception, so
                // callers see only this message.
                throw new Exception("Database connection could not be established");
            }
        }

        #endregion Private Methods
    }
}
