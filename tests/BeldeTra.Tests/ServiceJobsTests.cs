/*
 * Drives the running service through its POS TCP port the way a POS does. All tests share one
 * ServiceFixture through the "service" collection, so every test sees the same started service,
 * database and web service. Requests are XML strings (Trans fills REQUEST_TYPE and ACTION_TYPE
 * with location 1 and register 1), sent with ServiceFixture.Send, and Tag reads fields from the
 * reply. Effects that land in the database are polled with WaitFor, because the service handles
 * each message on its own thread. Tests that change shared settings restore them in finally blocks
 * so the seeded configuration holds for the rest of the collection.
 */
using System;
using System.Linq;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using BeldeTra;
using Xunit;

namespace BeldeTra.Tests
{
    /// <summary>The jobs of the service over its POS port, as a POS sends them, on a fresh installation.</summary>
    [Collection("service")]
    public class ServiceJobsTests
    {
        /// <summary>
        /// The same fixture instance for every test in the collection, injected by xUnit through
        /// the constructor.
        /// </summary>
        readonly ServiceFixture service;

        public ServiceJobsTests(ServiceFixture fixture)
        {
            service = fixture;
        }

        static string Tag(string reply, string tag)
        {
            // A non-greedy match with Singleline pairs the first opening tag with its nearest
            // closing tag, even across line breaks. For example, Tag("<A>1</A><A>2</A>", "A")
            // gives "1". The tag name goes into the pattern as is, so it must hold no regex
            // metacharacters.
            Match m = Regex.Match(reply, "<" + tag + ">(.*?)</" + tag + ">", RegexOptions.Singleline);
            // An absent tag gives null rather than "", so an equality assertion fails instead of
            // matching an empty value.
            return m.Success ? m.Groups[1].Value : null;
        }

        static string Trans(string requestType, string actionType, string extra = "")
        {
            // REQ_TRANS_ID is the tick count modulo 100000, a value from 0 to 99999, and two calls
            // within one tick share it. extra is spliced in verbatim before </TRANS>, so it must
            // already be well-formed XML.
            return "<TRANS><REQUEST_TYPE>" + requestType + "</REQUEST_TYPE><ACTION_TYPE>" + actionType + "</ACTION_TYPE><LOCATION>1</LOCATION><REGISTER>1</REGISTER><REQ_TRANS_ID>" + DateTime.Now.Ticks % 100000 + "</REQ_TRANS_ID>" + extra + "</TRANS>";
        }

        [Fact]
        public void StartCreatesTheDatabaseListensAndLaunchesTheConfiguredProcessor()
        {
            // The platform table is filled when the service creates its database at start. The
            // seeded file name IngenicoNUA is the program the fixture kills by its IngenicoNUA.exe
            // path on dispose.
            Assert.Equal("IngenicoNUA", (string)ServiceFixture.Scalar("SELECT [file_name] FROM [tblPlatform] WHERE [platform_code]='INGENICONUA'"));
            // 32000 is the seeded POS port the service listens on.
            Assert.Equal(32000, service.Service.ListeningPort);
            // The processor comes up on its own after start, so the test polls for up to 15
            // seconds until a connect to port 15022 succeeds. A refused connect raises
            // SocketException and counts as not listening yet.
            Assert.True(ServiceFixture.WaitFor(() =>
            {
                try { using (new TcpClient("127.0.0.1", 15022)) return true; }
                catch (SocketException) { return false; }
            }, 15000), "the processor of the seeded platform listens on its platform port");
            // Start also fetches the licence expiration from the web service, which records the
            // call in its log.
            Assert.Contains("GetLicenseExpiration -> answered", service.WebService.Log);
        }

        [Fact]
        public void HandshakeIsEchoed()
        {
            string handshake = "<TRANS><PTTRequest><Version>2</Version></PTTRequest></TRANS>";
            // A PTTRequest handshake comes back byte for byte, so the whole reply equals the
            // request.
            Assert.Equal(handshake, service.Send(handshake));
        }

        [Fact]
        public void SettingsQueriesAnswerFromTheConfiguration()
        {
            // Request type 99 with action 00 lists the platforms configured for the given
            // provider; the seeded CRDB platform yields the message checked below.
            string providers = service.Send(Trans("99", "00", "<PROVIDER>CRDB</PROVIDER>"));
            Assert.Equal("0", Tag(providers, "TransRespCode"));
            Assert.Equal("INGENICONUA|0^", Tag(providers, "TransRespMsg"));
            // no gift platform configured: action not supported
            Assert.Equal("4", Tag(service.Send(Trans("99", "00", "<PROVIDER>GIFT</PROVIDER>")), "TransRespCode"));

            // Actions 01 to 04 each answer one setting with code 0. Action 04 depends on the
            // provider: 120000 for CRDB and 60000 for GIFTLOY.
            Assert.Equal("0", Tag(service.Send(Trans("99", "01")), "TransRespMsg"));
            Assert.Equal("0", Tag(service.Send(Trans("99", "02", "<PROVIDER>5.90</PROVIDER>")), "TransRespCode"));
            Assert.Equal("0", Tag(service.Send(Trans("99", "03")), "TransRespMsg"));
            Assert.Equal("120000", Tag(service.Send(Trans("99", "04", "<PROVIDER>CRDB</PROVIDER>")), "TransRespMsg"));
            Assert.Equal("60000", Tag(service.Send(Trans("99", "04", "<PROVIDER>GIFTLOY</PROVIDER>")), "TransRespMsg"));
        }

        [Fact]
        public void RuntimeConfigurationIsSetReadAndManualEntryResetsItself()
        {
            try
            {
                // Shortens the static reset timer so the manual-entry reset is seen within the
                // 3-second wait below; finally puts back 60000.
                PAYLinqSvc.m_ManualCardEntryResetTimer.Interval = 500;
                // A runtime configuration update is answered with the bare text True, not with a
                // TRANS reply.
                Assert.Equal("True", service.Send("<ProcessorRuntimeConfigurationUpdate UseOfflineMode=\"True\" OfflineAuthorizationNumber=\"654321\" TipAmount=\"2.50\" RefundAuthorizationCode=\"AUTH77\" />"));
                string config = service.Send("<ProcessorRuntimeConfigurationUpdate GetConfiguration=\"True\" />");
                Assert.Contains("UseOfflineMode=\"True\"", config);
                Assert.Contains("OfflineAuthorizationNumber=\"654321\"", config);
                // TipAmount and the refund code are read from the static m_RuntimeConfiguration
                // rather than from the GetConfiguration reply; RefundAuthorizationCode lands in
                // RefundAuthorizationNumber.
                Assert.Equal(2.50m, PAYLinqSvc.m_RuntimeConfiguration.TipAmount);
                Assert.Equal("AUTH77", PAYLinqSvc.m_RuntimeConfiguration.RefundAuthorizationNumber);

                Assert.Equal("True", service.Send("<ProcessorRuntimeConfigurationUpdate UseManualCardEntryMode=\"True\" />"));
                Assert.Contains("UseManualCardEntryMode=\"True\"", service.Send("<ProcessorRuntimeConfigurationUpdate GetConfiguration=\"True\" />"));
                // UseManualCardEntryMode sets ForceManualCardEntry, and the timer clears it again.
                // With a 500 ms interval it must be false within 3 seconds.
                Assert.True(ServiceFixture.WaitFor(() => !PAYLinqSvc.m_RuntimeConfiguration.ForceManualCardEntry, 3000), "manual card entry is reset by the timer");
            }
            finally
            {
                // Switches offline mode off and empties the values so later tests start from
                // defaults; the reply is not checked.
                service.Send("<ProcessorRuntimeConfigurationUpdate UseOfflineMode=\"False\" OfflineAuthorizationNumber=\"\" TipAmount=\"0\" RefundAuthorizationCode=\"\" />");
                PAYLinqSvc.m_ManualCardEntryResetTimer.Interval = 60000;
            }
        }

        [Fact]
        public void PairingCodesAreStoredAndReset()
        {
            service.Send("<RenvoliaConfigurationUpdate><Action>1</Action><TerminalIpAddress>127.0.0.1</TerminalIpAddress><TerminalPairingCode>PAIR-4711</TerminalPairingCode></RenvoliaConfigurationUpdate>", 300);
            Assert.True(ServiceFixture.WaitFor(() => "PAIR-4711".Equals(ServiceFixture.Scalar("SELECT [AuthKey] FROM [tblTerminalKey] WHERE [terminal_id]='T1'"))));

            // Action 2 stores the code in tblTerminal's TerminalPairingCode instead.
            service.Send("<RenvoliaConfigurationUpdate><Action>2</Action><TerminalIpAddress>127.0.0.1</TerminalIpAddress><TerminalPairingCode>AND-99</TerminalPairingCode></RenvoliaConfigurationUpdate>", 300);
            Assert.True(ServiceFixture.WaitFor(() => "AND-99".Equals(ServiceFixture.Scalar("SELECT [TerminalPairingCode] FROM [tblTerminal] WHERE [terminal_id]='T1'"))));

            // Action 3 carries no code and clears TerminalPairingCode to NULL, which Scalar
            // returns as DBNull.
            service.Send("<RenvoliaConfigurationUpdate><Action>3</Action></RenvoliaConfigurationUpdate>", 300);
            Assert.True(ServiceFixture.WaitFor(() => ServiceFixture.Scalar("SELECT [TerminalPairingCode] FROM [tblTerminal] WHERE [terminal_id]='T1'") is DBNull));
        }

        [Fact]
        public void TerminalsAreVerifiedByAddressAndSerial()
        {
            Func<string, string> result = xml => Tag(service.Send("<TERMINALUTILITYTRANSACTION>" + xml + "</TERMINALUTILITYTRANSACTION>"), "RESULT");
            Assert.Equal("1", result("<TRANSTYPE>1</TRANSTYPE><TERMINALIP>127.0.0.1</TERMINALIP>"));
            Assert.Equal("2", result("<TRANSTYPE>1</TRANSTYPE><TERMINALIP>10.9.9.9</TERMINALIP>"));

            // TRANSTYPE 2 looks terminals up by serial, so T1 gets serial SN-1 first; this update
            // stays in place after the test.
            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [serialNumber]='SN-1' WHERE [terminal_id]='T1'");
            Assert.Equal("1", result("<TRANSTYPE>2</TRANSTYPE><TERMINALSERIAL>SN-1</TERMINALSERIAL>"));
            Assert.Equal("2", result("<TRANSTYPE>2</TRANSTYPE><TERMINALSERIAL>SN-2</TERMINALSERIAL>"));
        }

        [Fact]
        public void CreditRequestOnAFreshInstallationIsRefusedForWantOfALicence()
        {
            // Request type 00 carries AMOUNT 1000. The reply refuses it with code 2 because the
            // fresh database has no licence expiration date, which leaves DBCR false.
            string reply = service.Send(Trans("00", "00", "<AMOUNT>1000</AMOUNT><TRANS_NO>7</TRANS_NO>"));
            Assert.Equal("2", Tag(reply, "TransRespCode"));
            Assert.Equal("Request not supported", Tag(reply, "TransRespMsg"));
            Assert.False(GlobalParams.PAYLLicence.DBCR);
            Assert.IsType<DBNull>(ServiceFixture.Scalar("SELECT [licenseExpirationDate] FROM [tblAppInfo]"));
        }

        [Fact]
        public void LicenceNeedsAnUnexpiredDateAndAnEnabledPlatform()
        {
            try
            {
                // An expiration of yesterday keeps DBCR off once LoadLicence has re-read the
                // licence.
                GlobalParams.SetLicenseExpirationDate(DateTime.Today.AddDays(-1));
                PAYLinqSvc.LoadLicence();
                Assert.False(GlobalParams.PAYLLicence.DBCR);

                // Thirty days ahead turns DBCR on through the enabled INGENICONUA platform. Gift
                // stays off because no gift platform is set up.
                GlobalParams.SetLicenseExpirationDate(DateTime.Today.AddDays(30));
                PAYLinqSvc.LoadLicence();
                Assert.True(GlobalParams.PAYLLicence.DBCR);
                Assert.False(GlobalParams.PAYLLicence.Gift);
            }
            finally
            {
                // Clears the date and reloads, putting back the unlicensed state that the
                // fresh-installation credit test expects.
                DBServer.ExecuteNonQuery("UPDATE [tblAppInfo] SET [licenseExpirationDate]=NULL");
                PAYLinqSvc.LoadLicence();
            }
        }

        [Fact]
        public void RequestWithoutLocationTakesTheRegisterOfItsAddressAndOneWithoutTypeIsInvalid()
        {
            // 127.0.0.1 is the address of terminal T1, bound to location 1 / register 1
            string reply = service.Send("<TRANS><REQUEST_TYPE>99</REQUEST_TYPE><ACTION_TYPE>01</ACTION_TYPE><REQ_TRANS_ID>5</REQ_TRANS_ID></TRANS>");
            // Without LOCATION and REGISTER, the request is matched to the register bound to the
            // sender's address and answered normally.
            Assert.Equal("0", Tag(reply, "TransRespCode"));
            // A TRANS without REQUEST_TYPE is answered with code 1.
            Assert.Equal("1", Tag(service.Send("<TRANS><ACTION_TYPE>01</ACTION_TYPE><LOCATION>1</LOCATION><REGISTER>1</REGISTER></TRANS>"), "TransRespCode"));
        }

        [Fact]
        public void RequestIsAnsweredAfterLeadingBytesAndAfterAnXmlRequestOnTheSameConnection()
        {
            // a line break before <TRANS>: the message is still cut out whole and answered
            Assert.Equal("0", Tag(service.Send("\r\n" + Trans("99", "01")), "TransRespCode"));

            // an XML request and then a <TRANS> request on one connection: the second is not refused as busy
            using (TcpClient client = new TcpClient("127.0.0.1", service.Service.ListeningPort))
            {
                // A 5-second receive timeout makes a missing reply fail the test instead of
                // blocking.
                client.ReceiveTimeout = 5000;
                byte[] buffer = new byte[65536];
                client.Client.Send(System.Text.Encoding.UTF8.GetBytes("<ProcessorRuntimeConfigurationUpdate GetConfiguration=\"True\" />"));
                // Assumes one Receive holds the configuration reply; only the opening element name
                // is checked.
                Assert.Contains("<ProcessorRuntimeConfiguration ", System.Text.Encoding.UTF8.GetString(buffer, 0, client.Client.Receive(buffer)));
                // The TRANS request goes over the socket that has just carried the XML request,
                // and must be answered with code 0, not refused as busy.
                client.Client.Send(System.Text.Encoding.UTF8.GetBytes(Trans("99", "01")));
                string reply = System.Text.Encoding.UTF8.GetString(buffer, 0, client.Client.Receive(buffer));
                Assert.Equal("0", Tag(reply, "TransRespCode"));
            }
        }
    }
}
