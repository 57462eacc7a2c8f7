/*
 * Each test gets a TypesDB holding a single tblAppInfo table, set up by the constructor over one
 * connection that the instance keeps open and closes in Dispose, which xUnit calls after the test.
 * Statements go through Exec, and results are read with SqlDataReader. The asserts unbox each
 * column to the exact CLR type the provider returns, so a changed SQL type shows as an
 * InvalidCastException. Since the database is recreated per test, the rows each test inserts start
 * from an empty table.
 */
using System;
using System.Data.SqlClient;
using Xunit;

namespace SqlServer.Tests
{
    /// <summary>
    /// The column types that the project's statements get back (the updater's CAST to TINYINT and
    /// DATETIME, MAX of a datetime column), and the column defaults and NVARCHAR(MAX) columns of
    /// its schema scripts, as SQL Server gives them.
    /// </summary>
    [Collection("sqlserver")]
    public class TypedResultTests : IDisposable
    {
        /// <summary>
        /// Shared by Exec and every reader in the test; after USE TypesDB its session stays in that
        /// database.
        /// </summary>
        readonly SqlConnection cnn;

        public TypedResultTests(SqlServerFixture fixture)
        {
            // Clears pooled sessions, which can still be in TypesDB from the previous test, so the
            // DROP below is not blocked by them.
            SqlConnection.ClearAllPools();
            cnn = new SqlConnection(SqlServerFixture.CnnString("MASTER"));
            cnn.Open();
            Exec("IF DB_ID('TypesDB') IS NOT NULL DROP DATABASE [TypesDB]");
            Exec("CREATE DATABASE [TypesDB]");
            Exec("USE TypesDB");
            // configurationLevel and hasTerminalChanges are INT so the CASTs in the tests do the
            // conversion; createdOn's default has no parentheses and last_update's has them, and
            // both defaults are checked.
            Exec("CREATE TABLE [tblAppInfo] ([clientId] NVARCHAR(100) NULL, [configurationLevel] INT NULL, [hasTerminalChanges] INT NULL, " +
                 "[createdOn] DATETIME NOT NULL DEFAULT GETDATE(), [last_update] DATETIME DEFAULT (GETDATE()), [installationRestrictions] NVARCHAR(MAX) NULL)");
        }

        public void Dispose() { cnn.Dispose(); }

        /// <summary>
        /// An empty params array adds no parameters, so statements without any need no extra
        /// argument.
        /// </summary>
        void Exec(string sql, params SqlParameter[] pars)
        {
            using (SqlCommand cmd = new SqlCommand(sql, cnn))
            {
                cmd.Parameters.AddRange(pars);
                cmd.ExecuteNonQuery();
            }
        }

        [Fact]
        public void CastAndMaxGiveTheTypesThatSqlServerGives()
        {
            Exec("INSERT INTO [tblAppInfo] ([clientId], [configurationLevel], [hasTerminalChanges], [createdOn]) VALUES ('C1', 8, 1, '2026-03-04 05:06:07'), ('C2', 2, 0, '2026-05-06 07:08:09')");

            // TOP 1 with ORDER BY clientId returns C1's row, but the subquery's MAX spans the
            // whole table, so lastTransDate is C2's later createdOn while column 4 is C1's own.
            using (SqlCommand cmd = new SqlCommand("SELECT TOP 1 [clientId], CAST([configurationLevel] AS TINYINT) AS [configurationLevel], CAST([hasTerminalChanges] AS BIT), " +
                                                   "CAST((SELECT MAX(a.[createdOn]) FROM [tblAppInfo] a) AS DATETIME) AS [lastTransDate], CONVERT(datetime, [createdOn]) FROM [tblAppInfo] ORDER BY [clientId]", cnn))
            using (SqlDataReader dr = cmd.ExecuteReader())
            {
                Assert.True(dr.Read());
                // Unboxing needs the exact type: a boxed int cast to byte throws, so this passes
                // only if TINYINT comes back as byte.
                Assert.Equal((byte)8, (byte)dr["configurationLevel"]);
                // The BIT cast has no alias, so it is read by ordinal.
                Assert.True((bool)dr[2]);
                Assert.Equal(new DateTime(2026, 5, 6, 7, 8, 9), (DateTime)dr["lastTransDate"]);
                Assert.Equal(new DateTime(2026, 3, 4, 5, 6, 7), (DateTime)dr[4]);
            }
            // The first reader is closed by its using block before this one is opened on the same
            // connection.
            using (SqlCommand cmd = new SqlCommand("SELECT MAX([createdOn]), MIN([createdOn]) FROM [dbo].[tblAppInfo]", cnn))
            using (SqlDataReader dr = cmd.ExecuteReader())
            {
                Assert.True(dr.Read());
                Assert.Equal(new DateTime(2026, 5, 6, 7, 8, 9), (DateTime)dr[0]);
                Assert.Equal(new DateTime(2026, 3, 4, 5, 6, 7), (DateTime)dr[1]);
            }
        }

        [Fact]
        public void DefaultsWithAndWithoutParenthesesAndMaxColumnsAreKept()
        {
            // 5000 characters exceed the 4000 that a sized NVARCHAR can hold, so an exact match
            // shows the MAX column kept the whole string.
            string restrictions = new string('R', 5000);
            // GETDATE reads the server's clock, so the window runs from five seconds before to
            // five seconds after the test's own clock to allow for skew between the two.
            DateTime before = DateTime.Now.AddSeconds(-5);
            // createdOn and last_update are left out of the insert so both take their defaults.
            Exec("INSERT INTO [tblAppInfo] ([clientId], [installationRestrictions]) VALUES ('C1', @r)", new SqlParameter("@r", restrictions));

            using (SqlCommand cmd = new SqlCommand("SELECT [createdOn], [last_update], [installationRestrictions] FROM [tblAppInfo]", cnn))
            using (SqlDataReader dr = cmd.ExecuteReader())
            {
                Assert.True(dr.Read());
                Assert.InRange((DateTime)dr[0], before, DateTime.Now.AddSeconds(5));
                Assert.InRange((DateTime)dr[1], before, DateTime.Now.AddSeconds(5));
                Assert.Equal(restrictions, dr.GetString(2));
            }
        }

        [Fact]
        public void OffsetRowsSkipsTheFirstRowsOfTheOrder()
        {
            // As the TablePay transaction history pages its rows: ORDER BY ... OFFSET @startIndex ROWS.
            for (int n = 1; n <= 3; n++) Exec("INSERT INTO tblAppInfo (clientId, configurationLevel) VALUES (@c, @n)", new SqlParameter("@c", "C" + n), new SqlParameter("@n", n));
            // Levels 1 to 3 in descending order give C3, C2, C1; OFFSET 1 skips C3, and with no
            // FETCH every row after it comes back, hence C2, C1 and then no row.
            using (SqlCommand cmd = new SqlCommand("SELECT clientId FROM tblAppInfo ORDER BY configurationLevel DESC OFFSET @startIndex ROWS", cnn))
            {
                cmd.Parameters.AddWithValue("@startIndex", 1);
                using (SqlDataReader r = cmd.ExecuteReader())
                {
                    Assert.True(r.Read()); Assert.Equal("C2", r.GetString(0));
                    Assert.True(r.Read()); Assert.Equal("C1", r.GetString(0));
                    Assert.False(r.Read());
                }
            }
        }
    }
}
