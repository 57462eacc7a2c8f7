/*
 * Runs POSConnect against a separate positouch.exe process that answers the POSitouch exchange
 * folders, and checks the framed replies. Each fixture instance gives the process its own temp
 * folder, waits for its folders to appear, then writes the four folder settings into the
 * POSConnect host. Each test class gets its own fixture, so payments that change or close a seeded
 * check affect only the tests in that class. Shared ini and static settings keep all classes in
 * the "POSConnect" collection, which runs them one at a time.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;
using static POSConnect.Tests.PosConnectHost;

namespace POSConnect.Tests
{
    /// <summary>POSConnect with POSCONNECT_INTERFACE POSITOUCH, its four folders answered by the POSitouch stand-in process.</summary>
    public class POSitouchFixture : IDisposable
    {
        /// <summary>
        /// The 32-hex-digit Guid makes each fixture's folder unique, so two fixtures and their
        /// processes never share request or response files.
        /// </summary>
        readonly string _folder = Path.Combine(Path.GetTempPath(), "posconnect-positouch-" + Guid.NewGuid().ToString("N"));
        readonly Process _standIn;
        public readonly PosConnectHost Host;

        public POSitouchFixture()
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "positouch.exe");
            // Standard output is redirected and then read asynchronously on the next line, so the
            // child never stalls on a full pipe even though nothing here reads its output.
            _standIn = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" \"" + _folder + "\"") { UseShellExecute = false, RedirectStandardOutput = true });
            _standIn.BeginOutputReadLine();
            // Polls at most 100 times at 50 ms, about 5 seconds, for OrderResponses. If the folder
            // never appears, the loop just ends and setup goes on without an error.
            for (int i = 0; i < 100 && !Directory.Exists(Path.Combine(_folder, "OrderResponses")); i++)
                Thread.Sleep(50);
            string settings = "";
            // Each pair is a setting suffix and a folder name. "ORDERREQUESTS OrderRequests"
            // becomes <POSCONNECT_POSITOUCH_XML_ORDERREQUESTS> holding the OrderRequests path
            // under the temp folder.
            foreach (var pair in new[] { "CHECKREQUESTS CheckRequests", "CHECKRESPONSES CheckResponses", "ORDERREQUESTS OrderRequests", "ORDERRESPONSES OrderResponses" })
            {
                string[] p = pair.Split(' ');
                settings += "<POSCONNECT_POSITOUCH_XML_" + p[0] + ">" + Path.Combine(_folder, p[1]) + "</POSCONNECT_POSITOUCH_XML_" + p[0] + ">";
            }
            Host = new PosConnectHost("POSITOUCH", settings);
        }

        /// <summary>
        /// Shuts down in dependency order: the host stops using the folders, the process is killed
        /// and awaited so it releases its files, and only then is the folder tree deleted.
        /// </summary>
        public void Dispose()
        {
            Host.Dispose();
            _standIn.Kill();
            _standIn.WaitForExit();
            Directory.Delete(_folder, true);
        }
    }

    [Collection("POSConnect")]
    public class POSitouchTests : IClassFixture<POSitouchFixture>
    {
        readonly PosConnectHost _host;

        public POSitouchTests(POSitouchFixture fixture)
        {
            _host = fixture.Host;
        }

        /// <summary>
        /// The value goes into the XML as is, without escaping, so it must contain no markup
        /// characters.
        /// </summary>
        static string Query(string element, string value)
        {
            return "<POSRequest><TransactionCode>Query</TransactionCode><" + element + ">" + value + "</" + element + "></POSRequest>";
        }

        [Fact]
        public void QueryByCheckNumberGivesItsAmount()
        {
            var response = _host.Send(Query("Check", "2001"));
            Assert.Equal(0, ErrorCode(response));
            Assert.Equal(4250, Checks(response)["2001"]);
            Assert.Equal("True", (string)response.Element("SupportsTipOnlyPayments"));
        }

        [Fact]
        public void QueryByServerAndByTableFilterTheOpenChecks()
        {
            // A payment test in this class may already have closed check 2002, and xUnit does not
            // fix the order of tests. Dropping 2002 keeps this assertion true in either order.
            Assert.Equal(new[] { "2001" }, Checks(_host.Send(Query("Server", "21"))).Keys.Where(k => k != "2002"));
            var table = _host.Send(Query("Table", "31"));
            // Checks returns a SortedDictionary, so the keys compare in sorted order whatever
            // order the reply lists them in.
            Assert.Equal(new[] { "2001", "2004" }, Checks(table).Keys);
            Assert.Equal("900", (string)table.Descendants("Check").Single(c => (string)c.Element("Number") == "2004").Element("TipAmount"));
        }

        [Fact]
        public void CardPaymentsReduceTheBalanceAndTheCheckClosesWhenPaidInFull()
        {
            // Pays 1000 with a 200 tip, then expects 500 still due. The second payment of exactly
            // 500 settles the check, after which a query answers 10 because the check is no longer
            // open.
            Assert.Equal(0, ErrorCode(_host.Send(Payment("2002", "21", "32", 1000, 200, "VISA", "T1"))));
            Assert.Equal(500, Checks(_host.Send(Query("Check", "2002")))["2002"]);

            Assert.Equal(0, ErrorCode(_host.Send(Payment("2002", "21", "32", 500, 0, "VISA", "T2"))));
            Assert.Equal(10, ErrorCode(_host.Send(Query("Check", "2002")))); // closed on the POS: no longer open
        }

        [Fact]
        public void PaymentToACheckOpenAtATerminalIsRefused()
        {
            Assert.Equal(40, ErrorCode(_host.Send(Payment("2003", "22", "33", 500, 0, "VISA", "B1")))); // "Table is busy"
            // The refused payment must leave the balance untouched, so the check still shows its
            // full 2780.
            Assert.Equal(2780, Checks(_host.Send(Query("Check", "2003")))["2003"]);
        }

        [Fact]
        public void PaymentThePOSDeclinesIsNotReportedAsPosted()
        {
            // The POS rejects the unknown check, and the host passes that on as an error code
            // instead of 0.
            Assert.Equal(502, ErrorCode(_host.Send(Payment("2099", "21", "31", 500, 0, "VISA", "U1")))); // code 3 "Check # not found": ERROR_UNSPECIFIED
        }

        [Fact]
        public void QueryForAnUnknownCheckAnswersCheckNotFound()
        {
            Assert.Equal(10, ErrorCode(_host.Send(Query("Check", "2099")))); // ERROR_CHECKNOTFOUND
            // An unknown table answers 40, the same code as the busy table above.
            Assert.Equal(40, ErrorCode(_host.Send(Query("Table", "77")))); // ERROR_TABLENOTFOUND
        }
    }

    /// <summary>Its own stand-in, as the case closes a seeded check.</summary>
    [Collection("POSConnect")]
    public class POSitouchCloseOutTests : IClassFixture<POSitouchFixture>
    {
        readonly PosConnectHost _host;

        public POSitouchCloseOutTests(POSitouchFixture fixture)
        {
            _host = fixture.Host;
        }

        [Fact]
        public void AGiftCardPaymentIsClosedOutAsAGiftCard()
        {
            // Pays the whole 4250 so check 2001 closes, and swaps the masked card number that
            // Payment always sends for another mask. This class has its own fixture because
            // closing 2001 would break the other class's queries of it.
            Assert.Equal(0, ErrorCode(_host.Send(Payment("2001", "21", "31", 4250, 0, "GIFT", "G1").Replace("476173******0001", "************4321"))));
            string close;
            // The activity event adds entries under this same lock from the processor's threads,
            // so the list is read only while holding it.
            lock (_host.Activity)
                close = _host.Activity.Last(a => a.Contains("CloseTableIfPaidInFull: Request => <Orders>"));
            // Parses from <Orders> onward. Single fails unless exactly one CardPayment is present.
            var cardPayment = System.Xml.Linq.XElement.Parse(close.Substring(close.IndexOf("<Orders>"))).Descendants("CardPayment").Single();
            Assert.Equal("9", (string)cardPayment.Element("CardType"));
        }
    }

    [Collection("POSConnect")]
    public class ProcessorTests
    {
        [Fact]
        public void AnUnservedInterfaceClosesWithoutAReplyAndACorruptRequestIsAnswered()
        {
            using (var host = new PosConnectHost("STD"))
            {
                // With interface "STD", the test expects the connection to close with no reply
                // bytes, which Send reports as null.
                Assert.Null(host.Send("<POSRequest><TransactionCode>ChecksByCheckNo</TransactionCode><Check>1</Check></POSRequest>"));
                // An unknown transaction code is still answered, with a formatting error instead
                // of a silent close.
                var corrupt = host.Send("<POSRequest><TransactionCode>Bogus</TransactionCode></POSRequest>");
                Assert.Equal(560, ErrorCode(corrupt)); // ERROR_FORMATTING
                Assert.Equal("Incoming Message Corrupt", (string)corrupt.Element("ErrorMessage"));
            }
        }
    }
}
