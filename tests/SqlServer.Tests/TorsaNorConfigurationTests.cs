/*
 * Every test gets a PayLinqDB that the constructor drops, recreates and fills from TorsaNor.sql,
 * and xUnit builds a new class instance, and so runs that constructor, for each test. No rows or
 * settings carry over between tests. The tests change configuration through
 * RenvoliaRuntimeConfiguration's setters or by direct SQL. They check the outcome through a newly
 * constructed instance, Refresh, or a direct read of tblAppInfo, so what they prove is the value
 * kept in the database.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using ca.renvolia.TorsaNor;
using ca.renvolia.torsanor;
using Xunit;
using static ca.renvolia.SynoRex.GlobalProperties;

namespace SqlServer.Tests
{
    /// <summary>
    /// TorsaNor (047) keeps the runtime configuration in PayLinqDB through its stored procedures;
    /// with sqlexp.d beside it, DB.DBConnection reaches the named instance on this machine.
    /// </summary>
    [Collection("sqlserver")]
    public class TorsaNorConfigurationTests
    {
        public TorsaNorConfigurationTests(SqlServerFixture fixture)
        {
            // DROP DATABASE fails while another session is using the database, and pooled
            // connections from the previous test can still hold such sessions, so the pools are
            // cleared first.
            SqlConnection.ClearAllPools();
            using (SqlConnection cnn = new SqlConnection(SqlServerFixture.CnnString("MASTER")))
            {
                cnn.Open();
                SqlCommand cmd = cnn.CreateCommand();
                cmd.CommandText = "IF DB_ID('PayLinqDB') IS NOT NULL DROP DATABASE [PayLinqDB]";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE DATABASE [PayLinqDB]";
                cmd.ExecuteNonQuery();
                // USE moves this session into the new database so the objects the script creates
                // land there.
                cmd.CommandText = "USE PayLinqDB";
                cmd.ExecuteNonQuery();
                // The script is read from the test assembly's output directory, so TorsaNor.sql
                // has to be copied there.
                SqlServerFixture.RunScript(cmd, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TorsaNor.sql"));
            }
        }

        [Fact]
        public void SavedConfigurationIsLoadedByANewInstance()
        {
            RenvoliaRuntimeConfiguration config = new RenvoliaRuntimeConfiguration();
            Assert.Equal(INSTALLATION_CONFIGURATION_LEVELS.INSTALL, config.ConfigurationLevel);
            Assert.Null(config.LastConnectDate);

            DateTime connected = new DateTime(2026, 3, 4, 5, 6, 7);
            // Each setter reports success as a bool; asserting it here makes a failing procedure
            // call show at the setter rather than as a wrong value after reload.
            Assert.True(config.SetConfigurationLevel(INSTALLATION_CONFIGURATION_LEVELS.SETTINGS));
            Assert.True(config.SetTransactionLevel((INSTALLATION_TRANSACTION_LEVELS)2));
            Assert.True(config.SetInstallationId(4711));
            Assert.True(config.SetInstallationLocationId("LOC-7"));
            Assert.True(config.SetLastConnectDate(connected));
            Assert.True(config.SetLicenseExpirationDate(new DateTime(2030, 1, 31)));
            // This setter returns nothing, so its effect is checked by reading hasTerminalChanges
            // from tblAppInfo below.
            config.SetHasTerminalChanges();

            // Built after all the writes, this instance has to read them back from the database to
            // match.
            RenvoliaRuntimeConfiguration loaded = new RenvoliaRuntimeConfiguration();
            Assert.Equal(INSTALLATION_CONFIGURATION_LEVELS.SETTINGS, loaded.ConfigurationLevel);
            Assert.Equal((INSTALLATION_TRANSACTION_LEVELS)2, loaded.TransactionLevel);
            Assert.Equal(4711, loaded.InstallationId);
            Assert.Equal("LOC-7", loaded.InstallationLocationId);
            Assert.Equal(connected, loaded.LastConnectDate);

            using (SqlConnection cnn = DB.DBConnection)
            using (SqlCommand cmd = new SqlCommand("SELECT [hasTerminalChanges], [licenseExpirationDate] FROM [tblAppInfo]", cnn))
            using (SqlDataReader dr = cmd.ExecuteReader())
            {
                Assert.True(dr.Read());
                Assert.True((bool)dr["hasTerminalChanges"]);
                Assert.Equal(new DateTime(2030, 1, 31), (DateTime)dr["licenseExpirationDate"]);
            }
        }

        [Fact]
        public void MajorUpdateFlagIsClearedInTheDatabase()
        {
            // The flag is set in the table before the instance is built so that its constructor
            // reads it as true.
            using (SqlConnection cnn = DB.DBConnection)
                new SqlCommand("UPDATE [tblAppInfo] SET [performMajorUpdate]=1", cnn).ExecuteNonQuery();
            RenvoliaRuntimeConfiguration config = new RenvoliaRuntimeConfiguration();
            Assert.True(config.PerformMajorUpdate);

            config.SetMajorUpdateComplete();

            Assert.False(config.PerformMajorUpdate);
            // The first false can come from memory alone; after Refresh rereads, a second false
            // shows the cleared flag was written to the table.
            config.Refresh();
            Assert.False(config.PerformMajorUpdate);
        }

        [Fact]
        public void LocationsInUseJoinTerminalsAndRegistersWithoutDuplicates()
        {
            // Terminals give L1 and L2, registers give L2 and L3, and T3 has a NULL location; the
            // expected result holds L2 once and nothing for the NULL.
            using (SqlConnection cnn = DB.DBConnection)
                new SqlCommand("INSERT INTO tblTerminal (terminal_id, locationId) VALUES ('T1', 'L1'), ('T2', 'L2'), ('T3', NULL); INSERT INTO tblRegister (reg_code, loc_id) VALUES ('R1', 'L2'), ('R2', 'L3')", cnn).ExecuteNonQuery();

            var locations = new RenvoliaRuntimeConfiguration().LocationsInUse;

            // Sorted first, as only the set of locations is asserted, not their order.
            locations.Sort();
            Assert.Equal(new[] { "L1", "L2", "L3" }, locations.ToArray());
        }

        [Fact]
        public void ASetterReportsFalseWhenItsProcedureIsMissing()
        {
            // Dropping the procedure makes the setter's database call fail.
            using (SqlConnection cnn = DB.DBConnection)
                new SqlCommand("DROP PROCEDURE Configuration_SetInstallationId", cnn).ExecuteNonQuery();
            RenvoliaRuntimeConfiguration config = new RenvoliaRuntimeConfiguration();

            // The setter returns false instead of throwing, and the property keeps 0 rather than
            // taking 99.
            Assert.False(config.SetInstallationId(99));
            Assert.Equal(0, config.InstallationId);
        }
    }
}
