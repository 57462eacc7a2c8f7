/*
 * Checks the service's database calls against the SQL Server reached through the shared fixture.
 * The tests cover creating PayLinqDB and its two tables, writing and reading rows, backing up and
 * restoring, and finding that a database is absent. The constructor drops PayLinqDB from a master
 * connection, so every test starts without it, and CreateDatabase rebuilds it where a test needs
 * it. The three static helpers each open their own connection on DBConnString for every call.
 * Creating, backing up and restoring run on master connections.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using Xunit;

namespace SqlServer.Tests
{
    /// <summary>
    /// The service database (033) as SQLExpDBGeneration creates, backs up and restores it and as
    /// DBServer reads and writes it: SqlDataAdapter for RunSelectSQL, SqlCommand with SqlParameter[]
    /// for ExecuteNonQuery, ExecuteScalar for LookUpValue, on the connection string with MASTER
    /// swapped for PayLinqDB.
    /// </summary>
    [Collection("sqlserver")]
    public class ServiceDatabaseTests
    {
        const string DBName = "PayLinqDB";
        readonly string dbPath;
        /// <summary>
        /// Replace turns Initial Catalog=MASTER into Initial Catalog=PayLinqDB and keeps the rest
        /// of the string.
        /// </summary>
        static readonly string DBConnString = SqlServerFixture.CnnString("MASTER").Replace("MASTER", DBName);

        /// <summary>
        /// xUnit makes a new instance for each test, so this drop runs before every test.
        /// </summary>
        public ServiceDatabaseTests(SqlServerFixture fixture)
        {
            dbPath = fixture.DataDir;
            // Pooled connections to PayLinqDB left by an earlier test would keep the database in
            // use and make the DROP fail.
            SqlConnection.ClearAllPools();
            using (SqlConnection objCnn = new SqlConnection(SqlServerFixture.CnnString("MASTER")))
            {
                objCnn.Open();
                SqlCommand objCmd = objCnn.CreateCommand();
                try
                {
                    // When PayLinqDB does not exist the DROP raises a SqlException. It is ignored
                    // so the first test can start.
                    objCmd.CommandText = "DROP DATABASE [" + DBName + "]";
                    objCmd.ExecuteNonQuery();
                }
                catch (SqlException) { }
            }
        }

        /// <summary>
        /// Fill opens and closes the adapter's own connection, so the table comes back with no
        /// connection left open.
        /// </summary>
        static DataTable RunSelectSQL(string strSQL)
        {
            DataTable dt = new DataTable();
            using (SqlDataAdapter da = new SqlDataAdapter(strSQL, DBConnString))
                da.Fill(dt);
            return dt;
        }

        /// <summary>
        /// Returns the affected row count. Parameters are optional and attached before the text is
        /// run.
        /// </summary>
        static int ExecuteNonQuery(string strSQL, SqlParameter[] sqlParams = null)
        {
            using (SqlConnection cnn = new SqlConnection(DBConnString))
            {
                cnn.Open();
                using (SqlCommand cmd = cnn.CreateCommand())
                {
                    if (sqlParams != null) cmd.Parameters.AddRange(sqlParams);
                    cmd.CommandText = strSQL;
                    return cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// ExecuteScalar gives the first column of the first row, or null when the query returns no
        /// rows; the missing-key check relies on this.
        /// </summary>
        static object LookUpValue(string strSQL)
        {
            using (SqlConnection cnn = new SqlConnection(DBConnString))
            {
                cnn.Open();
                using (SqlCommand cmd = cnn.CreateCommand())
                {
                    cmd.CommandText = strSQL;
                    return cmd.ExecuteScalar();
                }
            }
        }

        /// <summary>ChkIfDBExist, then CreateNewDatabase and the script, as SQLExpDBGeneration.CreateDatabase runs them.</summary>
        void CreateDatabase()
        {
            using (SqlConnection objCnn = new SqlConnection(SqlServerFixture.CnnString("MASTER")))
            {
                objCnn.Open();
                SqlCommand objCmd = objCnn.CreateCommand();
                // The database must not exist yet; the constructor's drop makes sure of it.
                objCmd.CommandText = "SELECT name FROM MASTER..sysdatabases WHERE [name] = '" + DBName + "'";
                Assert.Null(objCmd.ExecuteScalar());

                // The database files go into a Data subfolder of the fixture's folder, created
                // here first.
                Directory.CreateDirectory(Path.Combine(dbPath, "Data"));
                // Quotes in the paths are doubled so each path fits inside its N'...' literal. The
                // data file's logical name is PayLinqDB, which FILE_ID looks up in the backup
                // test.
                objCmd.CommandText = "CREATE DATABASE [" + DBName + "] ON  PRIMARY " +
                                     "( NAME = N'" + DBName + "', FILENAME = N'" + Path.Combine(dbPath, "Data", DBName + ".MDF").Replace("'", "''") + "' , SIZE = 10240KB , " +
                                     "MAXSIZE = UNLIMITED, FILEGROWTH = 10% ) " +
                                     "LOG ON ( NAME = N'" + DBName + "_LOG', FILENAME = N'" + Path.Combine(dbPath, "Data", DBName + "_LOG.LDF").Replace("'", "''") + "' , SIZE = 2048KB , FILEGROWTH = 10%) ";
                objCmd.ExecuteNonQuery();
                // Switches this connection to the new database so the CREATE TABLE statements
                // below go into it, not into master.
                objCmd.CommandText = "USE " + DBName;
                objCmd.ExecuteNonQuery();
                objCmd.CommandText = "CREATE TABLE [dbo].[tblServicesExt]([id] [int] IDENTITY(1,1) NOT NULL, [s_name] [varchar](50) NOT NULL, [s_value] [varchar](255) NULL, CONSTRAINT [PK_tblServicesExt] PRIMARY KEY CLUSTERED ([id] ASC) WITH (PAD_INDEX = OFF) ON [PRIMARY]) ON [PRIMARY]";
                objCmd.ExecuteNonQuery();
                // platform_enable is an int read as bit flags by the platform query. amount is
                // money, which comes back as a decimal.
                objCmd.CommandText = "CREATE TABLE [dbo].[tblPlatform]([platform_code] [varchar](20) NOT NULL PRIMARY KEY, [platform_enable] [int] NOT NULL DEFAULT ((0)), [allow_cashback] [bit] NOT NULL DEFAULT ((0)), [amount] [money] NULL)";
                objCmd.ExecuteNonQuery();
            }
            Assert.True(File.Exists(Path.Combine(dbPath, "Data", DBName + ".MDF")));
        }

        [Fact]
        public void ServiceCreatesItsDatabaseThenWritesAndReadsIt()
        {
            CreateDatabase();

            Assert.Equal(1, ExecuteNonQuery("INSERT INTO [tblServicesExt] ([s_name], [s_value]) VALUES ('PT_WEBSERVICES_IP', @ipAddress)", new SqlParameter[] { new SqlParameter("@ipAddress", "10.1.2.3") }));
            // RenvoliaGlobal.InterfaceFileNum: update when the row is there, insert otherwise
            for (int n = 7; n <= 8; n++)
                ExecuteNonQuery("IF EXISTS(SELECT * FROM tblServicesExt WHERE s_name='PT_INT_FILE_NUM') UPDATE tblservicesext SET s_value='" + n + "' WHERE s_name='PT_INT_FILE_NUM' ELSE INSERT INTO tblservicesext (s_name, s_value) VALUES ('PT_INT_FILE_NUM', '" + n + "')");
            // One multi-row insert mixes parameters and literals: CRDB with flag 1 and amount
            // 12.34, and GIFT with flag 4 and no amount.
            ExecuteNonQuery("INSERT INTO tblPlatform (platform_code, platform_enable, allow_cashback, amount) VALUES (@c1, 1, 1, @a), ('GIFT', 4, 0, NULL)", new[] { new SqlParameter("@c1", "CRDB"), new SqlParameter("@a", 12.34m) });

            Assert.Equal("10.1.2.3", LookUpValue("SELECT s_value FROM tblServicesExt WHERE s_name = 'PT_WEBSERVICES_IP'"));
            // The loop's first pass inserted PT_INT_FILE_NUM as 7 and the second updated that row
            // to 8. So the key reads 8 and the table holds two rows.
            Assert.Equal("8", LookUpValue("SELECT s_value FROM tblServicesExt WHERE s_name = 'PT_INT_FILE_NUM'"));
            Assert.Equal(2, (Int32)LookUpValue("SELECT COUNT(*) FROM tblServicesExt"));
            // For a key with no row the result is null, not DBNull, because no row comes back at
            // all.
            Assert.Null(LookUpValue("SELECT s_value FROM tblServicesExt WHERE s_name = 'PT_BACKUP_PATH'"));

            // Tests bit 0 of the flags: CRDB's 1 & 1 = 1 matches and GIFT's 4 & 1 = 0 does not,
            // leaving one row.
            DataTable dtPlatforms = RunSelectSQL("SELECT platform_code, allow_cashback, amount FROM tblPlatform WHERE platform_enable & POWER(2, 0) = POWER(2, 0)");
            Assert.Equal(1, dtPlatforms.Rows.Count);
            Assert.Equal("CRDB", dtPlatforms.Rows[0]["platform_code"]);
            // The bit column arrives as a bool and the money column as a decimal.
            Assert.Equal(true, dtPlatforms.Rows[0]["allow_cashback"]);
            Assert.Equal(12.34m, dtPlatforms.Rows[0]["amount"]);
            // The update kept PT_INT_FILE_NUM's id of 2, the highest, so TOP 1 by id descending
            // returns it. The + operator joins the name and the value.
            DataTable dt = RunSelectSQL("SELECT TOP 1 s_name + '=' + s_value as [pairing] FROM tblServicesExt ORDER BY id DESC");
            Assert.Equal("PT_INT_FILE_NUM=8", dt.Rows[0]["pairing"]);
        }

        [Fact]
        public void BackupThenRestoreBringsBackTheSavedRows()
        {
            CreateDatabase();
            ExecuteNonQuery("INSERT INTO [tblServicesExt] ([s_name], [s_value]) VALUES ('PL_LOC', '1')");
            string backup = Path.Combine(dbPath, "PTreeDB.bak");
            using (SqlConnection objCnn = new SqlConnection(DBConnString))
            {
                objCnn.Open();
                SqlCommand cmd = objCnn.CreateCommand();
                // The data file, created first with the logical name PayLinqDB, has file id 1.
                cmd.CommandText = "SELECT FILE_ID('PayLinqDB')AS 'File ID'";
                string fileId = Convert.ToString(cmd.ExecuteScalar());
                Assert.Equal("1", fileId);
                // TRUNCATEONLY frees only the unused space at the end of that file. CHECKDB then
                // checks the database, and either statement fails the test only by raising an
                // error.
                cmd.CommandText = "DBCC SHRINKFILE (" + fileId + ", 0, TRUNCATEONLY)";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "DBCC CHECKDB";
                cmd.ExecuteNonQuery();
            }
            using (SqlConnection objCnn = new SqlConnection(SqlServerFixture.CnnString("MASTER")))
            using (SqlCommand objCmd = objCnn.CreateCommand())
            {
                objCnn.Open();
                // Run from master. INIT overwrites any backup already in the file, and the path
                // goes in as a parameter.
                objCmd.CommandText = "BACKUP DATABASE " + DBName + " TO DISK=@BackupFile WITH SKIP, NOFORMAT, INIT";
                objCmd.Parameters.AddWithValue("@BackupFile", backup);
                objCmd.ExecuteNonQuery();
            }
            Assert.True(File.Exists(backup));
            // Changed after the backup so that the restore can be seen to undo it.
            ExecuteNonQuery("UPDATE [tblServicesExt] SET [s_value] = '2' WHERE [s_name] = 'PL_LOC'");

            // RESTORE needs the database free of other connections, so the pooled ones left by the
            // helpers are closed first.
            SqlConnection.ClearAllPools();
            using (SqlConnection objCnn = new SqlConnection(SqlServerFixture.CnnString("MASTER")))
            using (SqlCommand objCmd = objCnn.CreateCommand())
            {
                objCnn.Open();
                objCmd.CommandText = "RESTORE DATABASE " + DBName + " FROM DISK= @BackupFile WITH REPLACE";
                objCmd.Parameters.AddWithValue("@BackupFile", backup);
                objCmd.ExecuteNonQuery();
            }

            // The value saved before the backup, 1, is back in place of 2.
            Assert.Equal("1", LookUpValue("SELECT [s_value] FROM [tblServicesExt] WHERE [s_name]='PL_LOC'"));
        }

        [Fact]
        public void AMissingDatabaseIsNotListedAndCannotBeUsed()
        {
            // SQLExpDBGeneration.ChkIfDBExist: not in sysdatabases, and USE fails
            using (SqlConnection objCnn = new SqlConnection(SqlServerFixture.CnnString("MASTER")))
            {
                objCnn.Open();
                SqlCommand objCmd = objCnn.CreateCommand();
                objCmd.CommandText = "SELECT name FROM MASTER..sysdatabases WHERE [name] = '" + DBName + "'";
                // The constructor dropped the database, so it is not listed, and USE on it raises
                // a SqlException.
                Assert.Null(objCmd.ExecuteScalar());
                objCmd.CommandText = "USE " + DBName + ";";
                Assert.Throws<SqlException>(() => objCmd.ExecuteNonQuery());
            }
        }
    }
}
