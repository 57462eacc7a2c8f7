/*
 * Tests POSConnect with the JALSALIX interface against the JalsaLixPOS library, and also checks
 * some third-party POS classes directly. JalsaLixFixture registers that library under its CLSID
 * for the class's lifetime and turns off the check for a running POS process. It then starts a
 * PosConnectHost and, on disposal, puts the registry back. Most tests send POSRequest XML through
 * the host and read results with the static ErrorCode, Checks and Payment helpers. Data carries
 * over between tests, so payment tests read a balance before paying and compare against it. The
 * last tests bypass the host: one serves PixelPTE over local TCP to POS_JalsaLixLORVIRIX, and the
 * other checks that check lists outlive their owner.
 */
using System;
using System.Linq;
using Microsoft.Win32;
using Xunit;
using static POSConnect.Tests.PosConnectHost;

namespace POSConnect.Tests
{
    /// <summary>POSConnect with POSCONNECT_INTERFACE JALSALIX against the JalsaLix stand-in, reached through its CLSID registration.</summary>
    public class JalsaLixFixture : IDisposable
    {
        /// <summary>
        /// The key whose CodeBase value is saved before Register runs and is written back in
        /// Dispose.
        /// </summary>
        const string Key = @"CLSID\{96F3DEDA-CD1E-48BA-A97C-6205CD6465D7}\InprocServer32";
        /// <summary>
        /// Null when the key or its CodeBase value was absent beforehand. Dispose takes a null here
        /// as the cue to delete the whole CLSID key.
        /// </summary>
        readonly object _previousCodeBase;
        public readonly PosConnectHost Host;

        public JalsaLixFixture()
        {
            // OpenSubKey returns null when the key doesn't exist, and key?. then leaves
            // _previousCodeBase null.
            using (var key = Registry.ClassesRoot.OpenSubKey(Key))
                _previousCodeBase = key?.GetValue("CodeBase");
            // Registration happens only after the old value is saved, so that Dispose can restore
            // it.
            JalsaLixPOS.Registration.Register();
            ca.renvolia.POS.ThirdPartyPOS.POS_JalsaLixPOS.CheckForJalsaLixPosProcess = false; // Program's /nocheckforpixelprocess
            // The host is created last, once the registration and the process-check setting are in
            // place.
            Host = new PosConnectHost("JALSALIX");
        }

        public void Dispose()
        {
            Host.Dispose();
            // With nothing saved, the whole CLSID tree is removed, not just InprocServer32.
            // Passing false means no exception is thrown if the tree is already gone.
            if (_previousCodeBase == null)
                Registry.ClassesRoot.DeleteSubKeyTree(@"CLSID\{96F3DEDA-CD1E-48BA-A97C-6205CD6465D7}", false);
            else
                using (var key = Registry.ClassesRoot.CreateSubKey(Key))
                    key.SetValue("CodeBase", _previousCodeBase);
        }
    }

    /// <summary>
    /// Joins the "POSConnect" collection, so xUnit doesn't run these tests in parallel with the
    /// others in that collection. One JalsaLixFixture serves every test of this class.
    /// </summary>
    [Collection("POSConnect")]
    public class JalsaLixTests : IClassFixture<JalsaLixFixture>
    {
        readonly PosConnectHost _host;

        public JalsaLixTests(JalsaLixFixture fixture)
        {
            _host = fixture.Host;
        }

        [Fact]
        public void CheckLookupByCheckNumberGivesItsTableAmountAndTax()
        {
            var response = _host.Send("<POSRequest><TransactionCode>ChecksByCheckNo</TransactionCode><Check>1001</Check></POSRequest>");
            Assert.Equal(0, ErrorCode(response));
            Assert.Equal(new[] { "1001" }, Checks(response).Keys);
            // The lookup gives amount 4520 for check 1001, a TaxAmount of 520 and table number 12.
            Assert.Equal(4520, Checks(response)["1001"]);
            Assert.Equal("520", (string)response.Element("Tables").Element("Table").Element("Checks").Element("Check").Element("TaxAmount"));
            Assert.Equal("12", (string)response.Element("TableNumber"));
        }

        [Fact]
        public void CheckLookupByServerKeepsOnlyTheServersOpenChecks()
        {
            var response = _host.Send("<POSRequest><TransactionCode>ChecksByServerNo</TransactionCode><Server>101</Server></POSRequest>");
            Assert.Equal(0, ErrorCode(response));
            Assert.Equal(new[] { "1001" }, Checks(response).Keys); // 1002 is BOB's, 1003 is locked at a station
        }

        [Fact]
        public void CheckLookupByTableListsEveryCheckOfTheTable()
        {
            var response = _host.Send("<POSRequest><TransactionCode>ChecksByTable</TransactionCode><Table>12</Table></POSRequest>");
            // Both checks at table 12 come back, whichever server they belong to.
            Assert.Equal(new[] { "1001", "1002" }, Checks(response).Keys);
        }

        [Fact]
        public void TablesByCashierGroupsTheCashiersChecksByTable()
        {
            var response = _host.Send("<POSRequest><TransactionCode>TablesByCashier</TransactionCode><Server>102</Server></POSRequest>");
            // The tables' order isn't relied on, because their numbers are sorted before
            // comparing.
            Assert.Equal(new[] { "12", "15" }, response.Element("Tables").Elements("Table").Select(t => (string)t.Element("Number")).OrderBy(n => n));
        }

        [Fact]
        public void QueryCarriesTheEnforcedGratuity()
        {
            // Single fails if table 15 returns more than one check.
            var check = _host.Send("<POSRequest><TransactionCode>Query</TransactionCode><Table>15</Table></POSRequest>").Descendants("Check").Single();
            Assert.Equal("1004", (string)check.Element("Number"));
            Assert.Equal("900", (string)check.Element("TipAmount"));
            Assert.Equal("True", (string)check.Element("TipMandatory"));
        }

        [Fact]
        public void CardPaymentReducesTheBalanceAndAnUnknownCardTypeIsRefused()
        {
            const string lookup = "<POSRequest><TransactionCode>ChecksByCheckNo</TransactionCode><Check>1002</Check></POSRequest>";
            int before = Checks(_host.Send(lookup))["1002"];
            // The balance falls by 500 only, so the 100 passed after the amount is not taken off
            // the check.
            Assert.Equal(0, ErrorCode(_host.Send(Payment("1002", "102", "12", 500, 100, "VISA", "A1"))));
            Assert.Equal(before - 500, Checks(_host.Send(lookup))["1002"]);

            Assert.Equal(600, ErrorCode(_host.Send(Payment("1002", "102", "12", 500, 0, "DINERS", "A2")))); // ERROR_UNKNOWNPAYMENTMETHOD
            // The refused payment leaves the balance where the first payment put it.
            Assert.Equal(before - 500, Checks(_host.Send(lookup))["1002"]);
        }

        [Fact]
        public void LookupAndPaymentKeepTheirAmountsUnderACommaCulture()
        {
            var culture = System.Globalization.CultureInfo.DefaultThreadCurrentCulture;
            // Under fr-CA, default formatting uses a comma as the decimal separator. The test
            // expects the same 4520 and the same 250 drop as elsewhere. The finally block restores
            // the previous default so that later tests run under it.
            System.Globalization.CultureInfo.DefaultThreadCurrentCulture = new System.Globalization.CultureInfo("fr-CA");
            try
            {
                const string lookup = "<POSRequest><TransactionCode>ChecksByCheckNo</TransactionCode><Check>1002</Check></POSRequest>";
                Assert.Equal(4520, Checks(_host.Send("<POSRequest><TransactionCode>ChecksByCheckNo</TransactionCode><Check>1001</Check></POSRequest>"))["1001"]);
                int before = Checks(_host.Send(lookup))["1002"];
                Assert.Equal(0, ErrorCode(_host.Send(Payment("1002", "102", "12", 250, 0, "VISA", "C1"))));
                Assert.Equal(before - 250, Checks(_host.Send(lookup))["1002"]);
            }
            finally
            {
                System.Globalization.CultureInfo.DefaultThreadCurrentCulture = culture;
            }
        }

        [Fact]
        public void PaymentToALockedCheckIsRefused()
        {
            var response = _host.Send(Payment("1003", "101", "14", 3310, 0, "VISA", "L1"));
            Assert.Equal(13, ErrorCode(response)); // ERROR_CHECKLOCKED
        }

        [Fact]
        public void PaymentToAnUnknownCheckIsRefused()
        {
            // The empty lookup first confirms that 1099 doesn't exist; only then is a payment to
            // it checked to fail.
            Assert.Empty(Checks(_host.Send("<POSRequest><TransactionCode>ChecksByCheckNo</TransactionCode><Check>1099</Check></POSRequest>")));
            Assert.NotEqual(0, ErrorCode(_host.Send(Payment("1099", "101", "12", 500, 0, "VISA", "U1"))));
        }

        [Fact]
        public void CancelIsAcknowledged()
        {
            var response = _host.Send("<POSRequest><TransactionCode>CheckCancel</TransactionCode><Check>1001</Check></POSRequest>");
            Assert.Equal(0, ErrorCode(response));
            Assert.Equal("SUCCESS", (string)response.Element("Result"));
        }

        [Fact]
        public void EmployeeLookupNamesTheServerAndRefusesUnknownOnes()
        {
            // First takes the first check from server 101's lookup, which carries the server's
            // name and employee id.
            var check = _host.Send("<POSRequest><TransactionCode>ChecksByServerNo</TransactionCode><Server>101</Server></POSRequest>").Descendants("Check").First();
            Assert.Equal("ALICE", (string)check.Element("EmployeeName"));
            Assert.Equal("5", (string)check.Element("EmployeeId"));

            Assert.Equal(30, ErrorCode(_host.Send("<POSRequest><TransactionCode>ChecksByServerNo</TransactionCode><Server>150</Server></POSRequest>"))); // ERROR_SERVERNOTFOUND
            // A delivery lookup with driver 777 also ends in 30, even though server 101 exists.
            var driver = _host.Send("<POSRequest><TransactionCode>ChecksByServerNo</TransactionCode><Server>101</Server><Delivery>true</Delivery><DriverNumber>777</DriverNumber></POSRequest>");
            Assert.Equal(30, ErrorCode(driver));
        }

        [Fact]
        public void ApplyPaymentRequestSendsItsEmployeeNumber()
        {
            // Built directly, without the host, to see how fields are written into the request
            // XML. ServerNumber goes out as WaiterNumber and EmployeeNum keeps its name.
            var request = new ca.renvolia.POS.ThirdPartyPOS.PixelRequest { TypeOfRequest = ca.renvolia.POS.ThirdPartyPOS.PixelRequest.RequestTypes.ApplyPayment, ServerNumber = "101", EmployeeNum = "102" };
            var xml = System.Xml.Linq.XElement.Parse(request.Xml);
            Assert.Equal("101", (string)xml.Element("WaiterNumber"));
            Assert.Equal("102", (string)xml.Element("EmployeeNum"));
        }

        [Fact]
        public async System.Threading.Tasks.Task AdminQueryOverTcpListsEveryOpenCheckWithOneServerLookup()
        {
            // The stand-in's Pixel XML over TCP (as POS_JalsaLixLORVIRIX reaches the POS), each request of a connection
            // answered in turn; the admin server 999 lists every open check and has no employee record.
            var pte = new JalsaLixPOS.PixelPTE();
            // Updated from the connection threads, which is why it is incremented with
            // Interlocked.
            int lookups = 0;
            // Port 0 lets the system choose a free port, which is read back from LocalEndpoint
            // when the POS object is created.
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            new System.Threading.Thread(() =>
            {
                System.Net.Sockets.TcpClient client;
                // Accept returns null once listener.Stop makes AcceptTcpClient throw, and that
                // ends this loop.
                while ((client = Accept(listener)) != null)
                {
                    var connection = client;
                    new System.Threading.Thread(() =>
                    {
                        var text = new System.Text.StringBuilder();
                        var buffer = new byte[4096];
                        int n, end;
                        try
                        {
                            // Each pass cuts one complete request ending in "</Request>" (10
                            // characters, hence end + 10) off the front of the buffer. Several
                            // requests in one receive, or one request split over two receives, are
                            // therefore each answered once.
                            while ((n = connection.Client.Receive(buffer)) > 0)
                                for (text.Append(System.Text.Encoding.UTF8.GetString(buffer, 0, n)); (end = text.ToString().IndexOf("</Request>")) >= 0; text.Remove(0, end + 10))
                                {
                                    string request = text.ToString(0, end + 10);
                                    if (request.Contains("<TypeOfRequest>5</TypeOfRequest>"))
                                        System.Threading.Interlocked.Increment(ref lookups);
                                    // The 999 WaiterNumber element is removed before PixelPTE sees
                                    // the request. The answer goes back on the same connection in
                                    // request order.
                                    connection.Client.Send(System.Text.Encoding.UTF8.GetBytes(pte.ProcessRequest(request.Replace("<WaiterNumber>999</WaiterNumber>", ""))));
                                }
                        }
                        catch (Exception) { }
                    }) { IsBackground = true }.Start();
                }
            }) { IsBackground = true }.Start();

            using (var pos = new ca.renvolia.POS.ThirdPartyPOS.POS_JalsaLixLORVIRIX("127.0.0.1", ((System.Net.IPEndPoint)listener.LocalEndpoint).Port, 0))
            {
                // ProcessRequest blocks, so it runs on the thread pool and is raced against a
                // 15-second delay. Assert.Same fails if the delay finishes first.
                var query = System.Threading.Tasks.Task.Run(() => pos.ProcessRequest(new ca.renvolia.POS.POSRequest { TransactionCode = ca.renvolia.POS.POSRequest.TransactionCodes.Query, Server = "999" }));
                Assert.Same(query, await System.Threading.Tasks.Task.WhenAny(query, System.Threading.Tasks.Task.Delay(15000))); // else no answer
                Assert.Equal(new[] { "1001", "1002", "1004" }, (await query).Tables.SelectMany(t => t.checks).Select(c => c.number).OrderBy(c => c));
            }
            // Stopping the listener makes Accept return null on the accept thread, so that thread
            // ends.
            listener.Stop();
            Assert.Equal(1, lookups); // not one more per check, sent at once on the one connection
        }

        static System.Net.Sockets.TcpClient Accept(System.Net.Sockets.TcpListener listener)
        {
            try { return listener.AcceptTcpClient(); } catch (Exception) { return null; }
        }

        /// <summary>
        /// NoInlining keeps the response local to this method. Once the method returns, only the
        /// returned list is still referenced, and GC.Collect is free to collect the response.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static System.Collections.Generic.List<ca.renvolia.POS.POSCheck> ChecksOfADroppedResponse()
        {
            var response = new ca.renvolia.POS.POSResponse();
            response.Checks.Add(new ca.renvolia.POS.POSCheck { number = "1001", amount = 4520 });
            return response.Checks;
        }

        /// <summary>
        /// Does the same as the method above, but for a POSTable and its checks list.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static System.Collections.Generic.List<ca.renvolia.POS.POSCheck> ChecksOfADroppedTable()
        {
            var table = new ca.renvolia.POS.POSTable();
            table.checks.Add(new ca.renvolia.POS.POSCheck { number = "1002", amount = 1250 });
            return table.checks;
        }

        [Fact]
        public void ChecksStayWithTheCallerAfterTheResponseOrTableIsCollected()
        {
            var checks = ChecksOfADroppedResponse();
            var tableChecks = ChecksOfADroppedTable();
            // Collects first and then waits for pending finalizers, so any finalizer of the
            // dropped objects has run before the lists are read.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            Assert.Equal("1001", checks.Single().number);
            Assert.Equal("1002", tableChecks.Single().number);
        }
    }
}
