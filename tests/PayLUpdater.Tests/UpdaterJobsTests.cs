/*
 * Runs the updater end to end against a test web service and a real database. Each test seeds rows
 * through UpdaterFixture's static Sql helper and starts the service with StartWebService. It then
 * runs the updater through fx.Run with switches that enable only the job under test. Finally it
 * checks the returned log text, what the service recorded (Data, Log, Totals, UpdateReports) and
 * the database through Scalar. All tests share one fixture, installation folder and database, so
 * rows a test adds or changes are put back in a finally block. One test instead calls
 * clsUpdate.SyncTerminalConfiguration directly, after opening the static IxtaLinInfo._cnnDB
 * connection itself.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.ServiceModel;
using System.Xml.Linq;
using ca.renvolia.webservices.contracts;
using Xunit;

namespace PayLUpdater.Tests
{
    /// <summary>
    /// Tests in the "updater" collection run one at a time, which they need: they all write the
    /// same tables, the same installation folder and the static IxtaLinInfo._cnnDB.
    /// </summary>
    [Collection("updater")]
    public class UpdaterJobsTests
    {
        readonly UpdaterFixture fx;

        /// <summary>
        /// xUnit passes in the shared fixture; InstallDir and Run are per instance, while Sql,
        /// Scalar and StartWebService are static on UpdaterFixture.
        /// </summary>
        public UpdaterJobsTests(UpdaterFixture fixture)
        {
            fx = fixture;
        }

        /// <summary>
        /// Finds the Installation element with the matching Id under the service's Client data;
        /// First throws when none matches, so a wrong id fails the test with an exception rather
        /// than a null.
        /// </summary>
        static XElement Installation(PayLinqWebServiceStandIn.Server ws, string id)
        {
            return ws.Data.Element("Client").Elements("Installation").First(i => (string)i.Attribute("Id") == id);
        }

        [Fact]
        public void PurgesLogsOlderThanTheSettingInTheLogFolderAndBelow()
        {
            // The old file goes in Log\Processor and the recent one in Log itself, so the test
            // also shows that the purge reaches subfolders.
            string logDir = Path.Combine(fx.InstallDir, "Log", "Processor");
            Directory.CreateDirectory(logDir);
            string old = Path.Combine(logDir, "COMM_old.log"), recent = Path.Combine(fx.InstallDir, "Log", "DEBUG_recent.log");
            File.WriteAllText(old, "old");
            // The timestamp is set after WriteAllText, because writing the file resets it to now.
            File.SetLastWriteTime(old, DateTime.Now.AddDays(-40));
            File.WriteAllText(recent, "recent");
            File.SetLastWriteTime(recent, DateTime.Now.AddDays(-20));
            // With a 30-day setting, the 40-day-old file is past the limit and must go, while the
            // 20-day-old one is within it and must stay.
            UpdaterFixture.Sql("INSERT INTO tblServicesExt (s_name, s_value) VALUES ('PL_PURGE_LOGS', '30')");
            try
            {
                // The service must be running; with no service the run logs "Cannot connect to Web
                // Services, exiting" and ends (see the last test).
                using (UpdaterFixture.StartWebService())
                {
                    fx.Run("/nodelay", "/norestart", "/noupdate", "/nosynclastconnect");
                }
                Assert.False(File.Exists(old));
                Assert.True(File.Exists(recent));
            }
            finally
            {
                // Removes the setting so later runs in the collection don't purge logs.
                UpdaterFixture.Sql("DELETE FROM tblServicesExt WHERE s_name='PL_PURGE_LOGS'");
            }
        }

        [Fact]
        public void SyncsTheLastConnectDateWithTheServiceAndKeepsItOnAMismatch()
        {
            // Clearing the date first means the later equality can only hold if this run wrote it.
            UpdaterFixture.Sql("UPDATE tblAppInfo SET lastConnectDate=NULL");
            using (PayLinqWebServiceStandIn.Server ws = UpdaterFixture.StartWebService())
            {
                string log = fx.Run("/nodelay", "/norestart", "/noupdate", "/synclastconnect");
                Assert.Contains("SyncLastConnectDate: Completed (SUCCESS)", log);
                // The date the service holds for installation 1 is the value expected in
                // tblAppInfo.
                DateTime onRecord = DateTime.Parse((string)Installation(ws, "1").Attribute("LastConnectDate"));
                Assert.Equal(onRecord, (DateTime)UpdaterFixture.Scalar("SELECT lastConnectDate FROM tblAppInfo"));

                // Another copy of the installation connected since: the service answers nil.
                Installation(ws, "1").SetAttributeValue("LastConnectDate", onRecord.AddHours(-1).ToString("s"));
                // The service's record is now one hour earlier than the database's. Per the
                // comment above, the service answers nil, and the updater logs a mismatch.
                log = fx.Run("/nodelay", "/norestart", "/noupdate", "/synclastconnect");
                Assert.Contains("Last Connect Date mismatch", log);
                // The database still holds the first synced value: a mismatch neither overwrites
                // the date nor clears it.
                Assert.Equal(onRecord, (DateTime)UpdaterFixture.Scalar("SELECT lastConnectDate FROM tblAppInfo"));
            }
        }

        [Fact]
        public void StoresTheRestrictionsAndDeactivatesWhenTheServiceRefusesActivation()
        {
            // Clearing the column first proves that the MAXTERMINALS=2 value below came from this
            // run.
            UpdaterFixture.Sql("UPDATE tblAppInfo SET installationRestrictions=NULL");
            using (PayLinqWebServiceStandIn.Server ws = UpdaterFixture.StartWebService())
            {
                fx.Run("/nodelay", "/norestart", "/noupdate", "/nosynclastconnect");
                Assert.Contains("GetInstallationIsActive -> answered", ws.Log);
            }
            Assert.Equal("MAXTERMINALS=2", UpdaterFixture.Scalar("SELECT installationRestrictions FROM tblAppInfo"));
            // configurationLevel 8 is the value this refused-activation run leaves in tblAppInfo.
            Assert.Equal(8, Convert.ToInt32(UpdaterFixture.Scalar("SELECT configurationLevel FROM tblAppInfo")));
        }

        /// <summary>
        /// Behind the activation check (which the licence server refuses): the sync as Main calls it,
        /// on a normal-mode installation, through the channel that Main opens.
        /// </summary>
        [Fact]
        public void SyncsTerminalConfigurationBothWays()
        {
            // configurationLevel=0 is the normal-mode installation the summary requires, and
            // hasTerminalChanges=1 marks local terminal changes to post; the flag must be cleared
            // again at the end.
            UpdaterFixture.Sql("UPDATE tblAppInfo SET configurationLevel=0, hasTerminalChanges=1");
            // T2 is an Ethernet terminal that the service's record deletes; T1 is already in the
            // seeded database.
            UpdaterFixture.Sql("INSERT INTO tblTerminal (terminal_id, locationId, ethernet_ip, port_number, comm_type, isDeleted, usageType) VALUES ('T2', '1', '127.0.0.1', 47311, 'ETHERNET', 0, '1')");
            // T3 is a serial terminal; its serial number must reach the service in the posted
            // list.
            UpdaterFixture.Sql("INSERT INTO tblTerminal (terminal_id, locationId, comm_type, serialNumber, isDeleted, usageType) VALUES ('T3', '1', 'SERIAL', 'SN-3', 0, '1')");
            try
            {
                // The channel is built the way the summary says Main opens it, to the address the
                // test service answers.
                using (PayLinqWebServiceStandIn.Server ws = UpdaterFixture.StartWebService())
                using (ChannelFactory<ITeldaRaChannel> factory = new ChannelFactory<ITeldaRaChannel>(new BasicHttpBinding(), new EndpointAddress("http://services.updates.example:3333/Renvolia/TeldaRa.svc/UpdDwnLoad")))
                {
                    ITeldaRaChannel channel = factory.CreateChannel();
                    // SyncTerminalConfiguration uses the static IxtaLinInfo._cnnDB, so the
                    // connection must be open before the call; it is disposed right after, before
                    // the assertions.
                    IxtaLinInfo._cnnDB = new SqlConnection(UpdaterFixture.ConnectionString);
                    IxtaLinInfo._cnnDB.Open();
                    new clsUpdate().SyncTerminalConfiguration(channel);
                    IxtaLinInfo._cnnDB.Dispose();

                    // The service's record deletes T2 here; T1, T2 and T3 are posted and T3 is now on record there.
                    Assert.True((bool)UpdaterFixture.Scalar("SELECT isDeleted FROM tblTerminal WHERE terminal_id='T2'"));
                    Assert.False((bool)UpdaterFixture.Scalar("SELECT isDeleted FROM tblTerminal WHERE terminal_id='T1'"));
                    // The service keeps the posted terminal list as an XML string on the
                    // installation, so it is parsed here.
                    XElement posted = XElement.Parse((string)Installation(ws, "1").Element("PostedTerminals"));
                    Assert.Equal("1001", (string)posted.Attribute("ClientId"));
                    // The terminals are sorted before comparing, so the order they were posted in
                    // does not matter.
                    Assert.Equal(new[] { "T1", "T2", "T3" }, posted.Elements("Terminal").Select(t => (string)t.Attribute("TerminalId")).OrderBy(t => t));
                    Assert.Equal("SN-3", (string)posted.Elements("Terminal").Single(t => (string)t.Attribute("TerminalId") == "T3").Attribute("SerialNumber"));
                    Assert.Contains(Installation(ws, "1").Elements("Terminal"), t => (string)t.Attribute("TerminalId") == "T3");
                    // The change flag is cleared only after a successful two-way sync.
                    Assert.False((bool)UpdaterFixture.Scalar("SELECT hasTerminalChanges FROM tblAppInfo"));
                }
            }
            finally
            {
                // Only the added terminals are removed; T1 belongs to the seeded data and stays.
                UpdaterFixture.Sql("DELETE FROM tblTerminal WHERE terminal_id IN ('T2', 'T3')");
            }
        }

        [Fact]
        public void PostsTheYearToDateTotalOfApprovedCardSales()
        {
            // The rows below are dated in the current year, except Y5, which falls in the previous
            // year.
            int year = DateTime.Now.Year;
            string insert = "INSERT INTO tblResponse (payl_trans_id, resp_code, processed_amt, card_type, trans_date, action_type) VALUES (@p0, @p1, @p2, @p3, @p4, '00')";
            // Counted: approved (resp_code 0) VISA sale of 1250 this year.
            UpdaterFixture.Sql(insert, "Y1", "0", "1250", "VISA", year + "-01-15 10:00:00");
            // Not counted: GIFT card type.
            UpdaterFixture.Sql(insert, "Y2", "0", "800", "GIFT", year + "-01-15 10:05:00");
            // Not counted: resp_code 5 is not an approval.
            UpdaterFixture.Sql(insert, "Y3", "5", "999", "VISA", year + "-01-15 10:06:00");
            // Counted: approved DEBIT sale of 700, so the total is 1250 + 700 = 1950.
            UpdaterFixture.Sql(insert, "Y4", "0", "700", "DEBIT", year + "-01-16 09:00:00");
            // Not counted: dated in the previous year.
            UpdaterFixture.Sql(insert, "Y5", "0", "5000", "VISA", (year - 1) + "-12-31 23:00:00");
            try
            {
                using (PayLinqWebServiceStandIn.Server ws = UpdaterFixture.StartWebService())
                {
                    fx.Run("/nodelay", "/norestart", "/noupdate", "/nosynclastconnect");
                    // The service files the total under the key "1001/1/1/<year>".
                    Assert.Equal(1950L, ws.Totals["1001/1/1/" + year]);
                }
            }
            finally
            {
                UpdaterFixture.Sql("DELETE FROM tblResponse WHERE payl_trans_id IN ('Y1', 'Y2', 'Y3', 'Y4', 'Y5')");
            }
        }

        [Fact]
        public void PostsTheInstallationProfileWithItsLanguageAndCurrency()
        {
            using (PayLinqWebServiceStandIn.Server ws = UpdaterFixture.StartWebService())
            {
                fx.Run("/nodelay", "/norestart", "/noupdate", "/nosynclastconnect");
                // The service stores the posted profile as an XML string, so it is parsed before
                // reading DETAIL_INSTALLATION.
                XElement detail = XElement.Parse((string)ws.Data.Element("Client").Element("Profile")).Element("DETAIL_INSTALLATION");
                Assert.Equal("ENG", (string)detail.Element("LANGUAGE"));
                Assert.Equal("CAD", (string)detail.Element("CURRENCY"));
            }
        }

        [Fact]
        public void RefreshesTheLocationsFromTheService()
        {
            // Leaves only location 9, which the service does not list, so the count below shows
            // that the refresh replaces rows rather than merges them.
            UpdaterFixture.Sql("DELETE FROM tblLocations");
            UpdaterFixture.Sql("INSERT INTO tblLocations (locationId, isActive, isSeasonalLocation) VALUES ('9', 1, 0)");
            using (UpdaterFixture.StartWebService())
            {
                fx.Run("/nodelay", "/norestart", "/noupdate", "/nosynclastconnect", "/synclocations");
            }
            // Two rows remain, locations 1 and 2 from the service; location 9 is gone.
            Assert.Equal(2, Convert.ToInt32(UpdaterFixture.Scalar("SELECT COUNT(*) FROM tblLocations")));
            Assert.Equal("Lakeside Patio", UpdaterFixture.Scalar("SELECT description FROM tblLocations WHERE locationId='2' AND isSeasonalLocation=1"));
            Assert.Equal(new DateTime(2026, 9, 30), UpdaterFixture.Scalar("SELECT seasonalExpirationDate FROM tblLocations WHERE locationId='2'"));
            // A location without seasonal dates keeps NULL in the date columns.
            Assert.Equal(DBNull.Value, UpdaterFixture.Scalar("SELECT seasonalEffectiveDate FROM tblLocations WHERE locationId='1'"));
        }

        [Fact]
        public void LicenceInformationIsRefusedAndNothingIsStored()
        {
            using (PayLinqWebServiceStandIn.Server ws = UpdaterFixture.StartWebService())
            {
                fx.Run("/nodelay", "/norestart", "/noupdate", "/nosynclastconnect");
                Assert.Contains("GetLicenceInfo -> refused", ws.Log);
            }
            // A refused licence request writes none of these four settings.
            Assert.Equal(0, Convert.ToInt32(UpdaterFixture.Scalar("SELECT COUNT(*) FROM tblServicesExt WHERE s_name IN ('dexp', 'gexp', 'lexp', 'cexp')")));
            Assert.Equal(DBNull.Value, UpdaterFixture.Scalar("SELECT licenseExpirationDate FROM tblAppInfo"));
        }

        [Fact]
        public void SoftwareUpdateDownloadsAndUnzipsThenStopsAtTheWindowsInstaller()
        {
            using (PayLinqWebServiceStandIn.Server ws = UpdaterFixture.StartWebService())
            {
                // /update enables the software-update job; the archive is downloaded and unzipped,
                // and the run fails at the MSI extraction step.
                string log = fx.Run("/nodelay", "/norestart", "/update", "/nosynclastconnect");
                Assert.Contains("Exception while extracting files from RENVOLIA.MSI package", log);
                string updateLog = File.ReadAllText(Path.Combine(fx.InstallDir, "Log", "Renvolia_6.1.0.0.log"));
                Assert.Contains("UPDATE STATUS: FAILED", updateLog);
                Assert.Contains("renvolia.msi", updateLog);
                // The downloaded archive stays in Temp and holds exactly one entry, the MSI.
                using (ZipArchive zip = ZipFile.OpenRead(Path.Combine(fx.InstallDir, "Temp", "Renvolia_6.1.0.0.zip")))
                {
                    Assert.Equal("renvolia.msi", zip.Entries.Single().FullName);
                }
                string report = ws.UpdateReports.Single();
                // The failed update is still reported to the service, with the update log text
                // included.
                Assert.StartsWith("1001|1||false|", report);
                Assert.Contains("UPDATE STATUS: FAILED", report);

                // Nothing newer on offer: no download.
                ws.Data.Element("Update").SetAttributeValue("Version", "6.0.0.0");
                log = fx.Run("/nodelay", "/norestart", "/update", "/nosynclastconnect");
                Assert.Contains("No updates at this time", log);
                // GetSoftwareUpdateArchive appears once in the service log, from the first run
                // only.
                Assert.Single(ws.Log, l => l.StartsWith("GetSoftwareUpdateArchive"));
            }
        }

        [Fact]
        public void EndsWithoutTheServiceWhenNotConfiguredOrTheServiceIsOffline()
        {
            // With no location set, the installation counts as not configured.
            UpdaterFixture.Sql("UPDATE tblAppInfo SET installationLocationId=NULL");
            try
            {
                using (PayLinqWebServiceStandIn.Server ws = UpdaterFixture.StartWebService())
                {
                    fx.Run("/nodelay", "/norestart", "/noupdate");
                    // No call reaches the service at all when the installation is not configured.
                    Assert.Empty(ws.Log);
                }
            }
            finally
            {
                // The location is restored before the offline checks below, so those runs fail at
                // the connection and not at the configuration check.
                UpdaterFixture.Sql("UPDATE tblAppInfo SET installationLocationId='1'");
            }
            // No service is running here, so the connection attempt fails.
            Assert.Contains("Cannot connect to Web Services, exiting", fx.Run("/nodelay", "/norestart", "/noupdate"));
            // with the service offline the run ends there, without the restart of the service
            string offline = fx.Run("/nodelay", "/noupdate");
            Assert.Contains("Cannot connect to Web Services, exiting", offline);
            Assert.DoesNotContain("StopService", offline);
        }
    }
}
