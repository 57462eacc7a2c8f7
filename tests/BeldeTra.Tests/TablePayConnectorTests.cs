/*
 * Runs each POS connector, chosen by the name given to TablePayScope, end to end through the
 * service's POS port. Each test sends a table or check query and a payment, which a test POS
 * answers; assertions read that POS's checks and log and include a request the POS refuses. For
 * TCP and TLS connectors, GlobalParams.TABLEPAYSetup is read into a local, given the POS port or
 * POSConnect address, and assigned back. File-drop connectors exchange files in the scope's
 * folder. Tests that start external programs under mono from the out folder kill them in finally
 * blocks.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;
using static BeldeTra.Tests.TablePayScope;

namespace BeldeTra.Tests
{
    /// <summary>Each POS connector (TABLEPAYSetup.InterfaceType): a query and a payment through the POS port, and the POS's refusal.</summary>
    [Collection("service")]
    public class TablePayConnectorTests
    {
        /// <summary>
        /// The same fixture instance ServiceJobsTests receives, since both classes belong to the
        /// service collection.
        /// </summary>
        readonly ServiceFixture service;

        public TablePayConnectorTests(ServiceFixture fixture)
        {
            service = fixture;
        }

        /// <summary>One request on the POS port; the reply may take a while when the POS is slow.</summary>
        string Ask(string message, int quietMs = 8000) => service.Send(message, quietMs);

        /// <summary>
        /// Shared by the NCC and Maitre'D tests. Server 11's table 21 must show check 3001 at 4250.
        /// Payment(1250, 200, ...) must leave that check at 3000, which is 4250 less 1250. A query
        /// for check 3003 must then fail with lockedCode. Each failure message carries the POS's
        /// log.
        /// </summary>
        void QueryPayAndRefuse(TablePayScope scope, string lockedCode)
        {
            // Request code 20 queries by server and table; an 8-second quiet time allows for a
            // slow POS.
            string table = Ask(Request(20, "<Server>11</Server><Table>21</Table>"), 8000);
            Assert.True("0" == Tag(table, "ResponseCode"), table + string.Join("\n", scope.Pos.Log));
            Assert.Contains("<Number>3001</Number>", table);
            Assert.Contains("<Amount>4250</Amount>", table);

            string post = Ask(Request(90, "<Server>11</Server><Table>21</Table><Check>3001</Check>" + TablePayTests.Payment(1250, 200, "C1")), 8000);
            Assert.True("0" == Tag(post, "ResponseCode"), post + string.Join("\n", scope.Pos.Log));
            Assert.Equal(3000, scope.Pos.Checks.Single(c => c.Number == "3001").Balance);

            // Both callers pass 13 as the refusal code for check 3003.
            Assert.Equal(lockedCode, Tag(Ask(Request(20, "<Server>11</Server><Check>3003</Check>"), 8000), "ResponseCode"));
        }

        [Fact]
        public void NccTableside()
        {
            using (TablePayScope scope = new TablePayScope("NCC"))
            {
                QueryPayAndRefuse(scope, "13");
                // Server 77 has no checks, which NCC reports as 30; the TLS connector reports the
                // same case as 31.
                Assert.Equal("30", Tag(Ask(Request(20, "<Server>77</Server><Table>21</Table>"), 8000), "ResponseCode"));
            }
        }

        [Fact]
        public void MaitreDFileDrop()
        {
            using (TablePayScope scope = new TablePayScope("MAITRED"))
            {
                QueryPayAndRefuse(scope, "13");
                // The first request file kept in BACKUP carries the number 000000.
                Assert.True(File.Exists(Path.Combine(scope.Folder, "BACKUP", "RPTT000000.xml")), "each request is kept in BACKUP");
                // An unknown check, 9999, is answered with code 10 on this connector.
                Assert.Equal("10", Tag(Ask(Request(20, "<Server>11</Server><Check>9999</Check>"), 8000), "ResponseCode"));
            }
        }

        [Fact]
        public void StandardFileDrop()
        {
            using (TablePayScope scope = new TablePayScope("PT_STD_FD"))
            {
                // Request code 5 queries one check by server and check number, without a table.
                string check = Ask(Request(5, "<Server>12</Server><Check>3004</Check>"), 8000);
                Assert.True("0" == Tag(check, "ResponseCode"), check + string.Join("\n", scope.Pos.Log));
                Assert.Contains("<Amount>6000</Amount>", check);
                // The full 6000 with no tip is paid, after which the POS must mark check 3004
                // closed.
                string post = Ask(Request(90, "<Server>12</Server><Table>23</Table><Check>3004</Check>" + TablePayTests.Payment(6000, 0, "F1")), 8000);
                Assert.Equal("0", Tag(post, "ResponseCode"));
                Assert.True(scope.Pos.Checks.Single(c => c.Number == "3004").Closed);
                Assert.True(File.Exists(Path.Combine(scope.Folder, "BACKUP", "RPTT000001.xml")), "the request files are numbered in turn");
            }
        }

        static string StandIn(ServiceFixture service, string project, string exe)
        {
            // Climbs five folders above the install directory to out/stubs/<project>/<exe>, so the
            // test depends on that build output layout.
            return Path.GetFullPath(Path.Combine(service.InstallDir, "..", "..", "..", "..", "..", "out", "stubs", project, exe));
        }

        [Fact]
        public void PixelOverTcp()
        {
            using (TablePayScope scope = new TablePayScope("PIXEL"))
            {
                // The settings are copied out, changed, and written back as a whole through
                // GlobalParams.TABLEPAYSetup.
                TablePaySettings setup = GlobalParams.TABLEPAYSetup;
                // ServePixel is given port 0 and the JalsaLixPOS.exe path, and the port it returns
                // becomes the connector's PosPort.
                setup.PosPort = scope.Pos.ServePixel(0, StandIn(service, "jalsalix-pos", "JalsaLixPOS.exe"));
                GlobalParams.TABLEPAYSetup = setup;

                string table = Ask(Request(20, "<Server>101</Server><Table>12</Table>"));
                Assert.True("0" == Tag(table, "ResponseCode"), table + string.Join("\n", scope.Pos.Log));
                Assert.Contains("<Number>1001</Number>", table);
                // Check 1001 starts at 4520.
                Assert.Contains("<Amount>4520</Amount>", table);

                // the card codes sent to this POS are its pay method names (tblPayLToClientCardType)
                DBServer.ExecuteNonQuery("UPDATE [tblPayLToClientCardType] SET [client_card_code]='VISA' WHERE [payl_card_code]='VISA'");
                string post;
                // The VISA mapping set just above is switched back to VI in finally, even if the
                // request throws, because the table is shared with later tests.
                try
                {
                    post = Ask(Request(90, "<Server>101</Server><Table>12</Table><Check>1001</Check>" + TablePayTests.Payment(2000, 300, "X1")));
                }
                finally
                {
                    DBServer.ExecuteNonQuery("UPDATE [tblPayLToClientCardType] SET [client_card_code]='VI' WHERE [payl_card_code]='VISA'");
                }
                Assert.True("0" == Tag(post, "ResponseCode"), post + string.Join("\n", scope.Pos.Log));
                // Paying 2000 leaves 2520, which is 4520 less 2000, so the 300 tip does not lower
                // the balance.
                Assert.Contains("<Amount>2520</Amount>", Ask(Request(5, "<Server>101</Server><Check>1001</Check>")));

                // 1003 is open at a station of the POS
                Assert.NotEqual("0", Tag(Ask(Request(90, "<Server>101</Server><Table>14</Table><Check>1003</Check>" + TablePayTests.Payment(1000, 0, "X2"))), "ResponseCode"));
            }
        }

        [Fact]
        public void IngenicoPatOverTls()
        {
            using (TablePayScope scope = new TablePayScope("INGENICO"))
            {
                // the POS side of the TLS link presents the same certificate as the service (Resources.ingenicopat)
                TablePaySettings setup = GlobalParams.TABLEPAYSetup;
                // The POS serves TLS on a system-chosen port with the certificate loaded from the
                // service's ingenicopat resource.
                setup.PosPort = scope.Pos.ServePat(0, new System.Security.Cryptography.X509Certificates.X509Certificate2(BeldeTra.Properties.Resources.ingenicopat, "CERTIFICATE_PASSWORD"));
                setup.POSConnector_EnableSSL = true;
                // SSL and InterfaceMessageType "1" are set together with the port before the
                // single write-back.
                setup.InterfaceMessageType = "1";
                GlobalParams.TABLEPAYSetup = setup;

                string table = Ask(Request(20, "<Server>11</Server><Table>21</Table>"));
                Assert.True("0" == Tag(table, "ResponseCode"), table + string.Join("\n", scope.Pos.Log));
                Assert.Contains("<Number>3001</Number>", table);
                Assert.Contains("<Amount>4250</Amount>", table);

                string post = Ask(Request(90, "<Server>11</Server><Table>21</Table><Check>3001</Check>" + TablePayTests.Payment(1250, 200, "I1")));
                Assert.True("0" == Tag(post, "ResponseCode"), post + string.Join("\n", scope.Pos.Log));
                Assert.Equal(3000, scope.Pos.Checks.Single(c => c.Number == "3001").Balance);

                // an unknown server has no checks
                Assert.Equal("31", Tag(Ask(Request(20, "<Server>77</Server><Table>21</Table>")), "ResponseCode"));
            }
        }

        [Fact]
        public void JalsaLixThroughPOSConnect()
        {
            using (TablePayScope scope = new TablePayScope("JALSALIX"))
            {
                // POSConnect as it is installed (out/renvolia.ini: JALSALIX on 32005), the JalsaLix stand-in registered for it
                using (Process register = Process.Start(new ProcessStartInfo("mono", "\"" + StandIn(service, "jalsalix-pos", "JalsaLixPOS.exe") + "\" /regserver") { UseShellExecute = false, RedirectStandardOutput = true }))
                {
                    // Registers the JalsaLix program with /regserver and waits up to 20 seconds;
                    // its exit code is not checked.
                    register.WaitForExit(20000);
                }
                string posConnect = Path.GetFullPath(Path.Combine(service.InstallDir, "..", "..", "..", "..", "..", "out", "POSConnect.exe"));
                // POSConnect runs from its own folder as working directory, next to the installed
                // ini.
                using (Process relay = Process.Start(new ProcessStartInfo("mono", "\"" + posConnect + "\" /nocheckforpixelprocess /recycle") { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = Path.GetDirectoryName(posConnect) }))
                {
                    try
                    {
                        TablePaySettings setup = GlobalParams.TABLEPAYSetup;
                        setup.POSConnect_IPAddress = System.Net.IPAddress.Loopback;
                        setup.POSConnect_Port = 32005;
                        GlobalParams.TABLEPAYSetup = setup;
                        // POSConnect needs time to open its port, so the test polls for up to 20
                        // seconds before querying.
                        Assert.True(ServiceFixture.WaitFor(() =>
                        {
                            try { using (new System.Net.Sockets.TcpClient("127.0.0.1", 32005)) return true; }
                            catch (System.Net.Sockets.SocketException) { return false; }
                        }, 20000), "POSConnect listens");

                        string table = Ask(Request(20, "<Server>101</Server><Table>12</Table>"));
                        Assert.True("0" == Tag(table, "ResponseCode"), table);
                        Assert.Contains("<Number>1001</Number>", table);
                        Assert.Contains("<Amount>4520</Amount>", table);
                    }
                    finally
                    {
                        // Killed in finally so POSConnect does not outlive the test; the fixture's
                        // Dispose only kills the processor.
                        relay.Kill();
                    }
                }
            }
        }

        [Fact]
        public void POSConnectThatStopsShortOfItsLengthTimesOutInSeconds()
        {
            // a POSConnect that announces 200 bytes and then trickles one byte every 300 ms for 20 s
            System.Net.Sockets.TcpListener listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            var relay = System.Threading.Tasks.Task.Run(() =>
            {
                using (var client = listener.AcceptTcpClient())
                {
                    // Reads the request once, ignoring its content, before writing the six-digit
                    // length header.
                    client.GetStream().Read(new byte[4096], 0, 4096);
                    client.GetStream().Write(System.Text.Encoding.ASCII.GetBytes("000200"), 0, 6);
                    // One byte every 300 ms over 20 seconds is about 67 bytes, never the 200
                    // announced, so only the client's own deadline can end the read.
                    for (Stopwatch sent = Stopwatch.StartNew(); sent.ElapsedMilliseconds < 20000; System.Threading.Thread.Sleep(300))
                        client.GetStream().Write(new byte[] { (byte)'<' }, 0, 1);
                }
            });
            try
            {
                Stopwatch asked = Stopwatch.StartNew();
                // The connector is built directly, without the service, against the listener's
                // system-chosen port.
                var pos = new ca.renvolia.POS.ThirdPartyPOS.POS_RenvoliaPOSConnect(System.Net.IPAddress.Loopback, ((System.Net.IPEndPoint)listener.LocalEndpoint).Port, 0);
                var reply = pos.ProcessRequest(new ca.renvolia.POS.POSRequest { TransactionCode = ca.renvolia.POS.POSRequest.TransactionCodes.ChecksByServerNo, Server = "11" });
                // A short read must end as ERROR_COMMUNICATION, not as a partial reply.
                Assert.Equal(ca.renvolia.POS.ResultCodes.ERROR_COMMUNICATION, reply.ErrorCode);
                // 15 seconds is below the 20-second trickle, so a deadline that restarted with
                // each byte would fail here.
                Assert.True(asked.ElapsedMilliseconds < 15000, "the read deadline is a few seconds, not " + asked.ElapsedMilliseconds + " ms");
            }
            finally
            {
                listener.Stop();
                // The writer loop may run to its 20-second end or throw once the socket closes;
                // the wait is capped at 25 seconds and its AggregateException is ignored.
                try { relay.Wait(25000); } catch (AggregateException) { }
            }
        }

        [Fact]
        public void POSitouchFileDrop()
        {
            using (TablePayScope scope = new TablePayScope("POSITOUCH"))
            {
                TablePaySettings setup = GlobalParams.TABLEPAYSetup;
                // All four request and response folders sit inside the scope's folder, and that
                // same folder is passed to positouch.exe.
                setup.POSCheckQueryRequestPath = Path.Combine(scope.Folder, "CheckRequests");
                setup.POSCheckQueryResponsePath = Path.Combine(scope.Folder, "CheckResponses");
                setup.POSOrderRequestPath = Path.Combine(scope.Folder, "OrderRequests");
                setup.POSOrderResponsePath = Path.Combine(scope.Folder, "OrderResponses");
                GlobalParams.TABLEPAYSetup = setup;
                string standIn = StandIn(service, "positouch", "positouch.exe");
                using (Process pos = Process.Start(new ProcessStartInfo("mono", "\"" + standIn + "\" \"" + scope.Folder + "\"") { UseShellExecute = false, RedirectStandardOutput = true }))
                {
                    var output = new System.Collections.Concurrent.ConcurrentQueue<string>();
                    // Every line the POS prints is queued, with a null line stored as empty, so
                    // later asserts can search what it was sent.
                    pos.OutputDataReceived += (s, e) => output.Enqueue(e.Data ?? "");
                    pos.BeginOutputReadLine();
                    try
                    {
                        string table = Ask(Request(20, "<Server>21</Server><Table>31</Table>"), 8000);
                        Assert.True("0" == Tag(table, "ResponseCode"), table);
                        Assert.Contains("<Number>2001</Number>", table);
                        // Payments get 15 seconds of quiet time because each step goes through
                        // files.
                        string post = Ask(Request(90, "<Server>21</Server><Table>31</Table><Check>2001</Check>" + TablePayTests.Payment(4250, 0, "T1")), 15000);
                        Assert.True("0" == Tag(post, "ResponseCode"), post);
                        // 2003 is open at a terminal of the POS: "Table is busy"
                        Assert.Equal("40", Tag(Ask(Request(90, "<Server>22</Server><Table>33</Table><Check>2003</Check>" + TablePayTests.Payment(1000, 0, "T2")), 15000), "ResponseCode"));
                        // payments already taken (cash): the service only closes the check, and answers success
                        ZenbeVia.ProcessorResponseParam cash = new ZenbeVia.ProcessorResponseParam { ApprovedAmount = "1500", Tip = "0", AuthCode = "CASH1", CardType = "CASH", CardTypePT = "CASH", HostCardType = "CASH", ResponseCode = "0", TransId = "CASH1" };
                        // Appends a PaymentResponseCollection holding the serialized cash response
                        // to the usual payment XML.
                        string paid = Ask(Request(90, "<Server>21</Server><Table>32</Table><Check>2002</Check>" + TablePayTests.Payment(1500, 0, "CASH1") + "<PaymentResponseCollection>" + cash.SerializeResponse() + "</PaymentResponseCollection>"), 15000);
                        Assert.True("0" == Tag(paid, "ResponseCode"), paid);
                        // a gift payment (card code GIFT for this POS) is closed out as a gift card, CardType 9, not as debit
                        DBServer.ExecuteNonQuery("INSERT INTO [tblPayLToClientCardType] ([payl_card_code], [payl_card_desc], [client_card_code]) VALUES ('GIFT', 'GIFT', 'GIFT')");
                        // Swaps VISA for GIFT and 4242 for 4321 in the payment XML, so this
                        // payment can be found in the POS output by 4321.
                        Assert.Equal("0", Tag(Ask(Request(90, "<Server>22</Server><Table>31</Table><Check>2004</Check>" + TablePayTests.Payment(6900, 0, "G1").Replace("VISA", "GIFT").Replace("4242", "4321")), 15000), "ResponseCode"));
                        Assert.True(ServiceFixture.WaitFor(() => output.Any(l => l.Contains("<Function>4</Function>") && l.Contains("4321"))), string.Join("\n", output));
                        // The latest Function 4 line that contains 4321 must carry CardType 9.
                        Assert.Equal("9", Tag(output.Last(l => l.Contains("<Function>4</Function>") && l.Contains("4321")), "CardType"));
                    }
                    finally
                    {
                        // Removes the GIFT mapping inserted above so the table matches its seeded
                        // rows, then kills the POS process.
                        DBServer.ExecuteNonQuery("DELETE FROM [tblPayLToClientCardType] WHERE [payl_card_code]='GIFT'");
                        pos.Kill();
                    }
                }
            }
        }
    }
}
