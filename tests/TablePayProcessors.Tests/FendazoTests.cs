/*
 * FendazoFixture launches move5000terminal.exe and Fendazo5000.exe through Launched, plus an
 * in-process TablePayHostPeer, in local or cloud mode by its constructor argument;
 * FendazoCloudFixture picks cloud. Send builds a ProcessorRequestParamCrDB, sends it as XML to the
 * processor's port and parses the XML reply. TablePay drives table-side commands through the
 * terminal process and parses its JSON answer. FendazoTests uses a local launch and
 * FendazoCloudTests a cloud one, and both run the same GetTables and GetTable checks. Each class
 * shares one fixture, so its tests share the host's tables and the id counter.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Newtonsoft.Json.Linq;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

namespace TablePayProcessors.Tests
{
    /// <summary>
    /// 025 (Fendazo5000) started as the service launches it, LOCAL (tablepayhostlocale=0) or CLOUD (=1), against the Move5000
    /// stand-in: its cashier port, its table side (LOCAL) and its pay-at-table host on localhost:443 (CLOUD: gcserver=localhost;
    /// the code's port is 443).
    /// </summary>
    public class FendazoFixture : IDisposable
    {
        /// <summary>
        /// Set once the processes are launched; the echo test times its wait from it.
        /// </summary>
        public DateTime Started;
        public Launched Terminal, Processor;
        public readonly TablePayHostPeer Host = new TablePayHostPeer();
        /// <summary>
        /// Field initializers run before the constructor, so all three ports are picked before
        /// Start uses them.
        /// </summary>
        public readonly int TerminalPort = Launched.FreePort(), LocalPort = Launched.FreePort(), TablePayPort = Launched.FreePort();
        /// <summary>
        /// Directory returned by Launched.TrustLocalhost, set only in cloud mode and deleted in
        /// Dispose.
        /// </summary>
        string _store;
        /// <summary>
        /// Counter behind each request's message and transaction ids.
        /// </summary>
        int _id;

        public FendazoFixture() : this(false)
        {
        }

        protected FendazoFixture(bool cloud)
        {
            // A constructor that throws hands back no fixture for anyone to dispose, so the
            // processes started so far are stopped here before rethrowing.
            try { Start(cloud); } catch { Dispose(); throw; }
        }

        void Start(bool cloud)
        {
            // Pipe-separated arguments added after the processor's port; the tablepay entries
            // point the host side at Host's port and the table side at TablePayPort.
            string common = "|||||FALSE|FALSE|||0||FALSE|FALSE|3|enabletablepay=true|tablepayhostip=127.0.0.1|tablepayhostport=" + Host.Port + "|tablepayip=127.0.0.1|tablepaycomtype=TCP|tablepayport=" + TablePayPort;
            if (!cloud)
            {
                Terminal = new Launched("move5000terminal.exe", TerminalPort.ToString(), TerminalPort);
                // The quotes keep the whole pipe string as one command-line argument.
                Processor = new Launched("Fendazo5000.exe", "\"" + LocalPort + common + "|tablepayhostlocale=0\"", LocalPort);
            }
            else
            {
                // The code's cloud port is 443: other stand-ins (027's, 014's) use it too, so wait until it is free.
                for (DateTime until = DateTime.Now.AddSeconds(60); ; Thread.Sleep(500))
                {
                    // Binding and releasing 443 succeeds only while no other listener holds it; it
                    // is retried every 500 ms and gives up after 60 s.
                    var probe = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 443);
                    try { probe.Start(); probe.Stop(); break; }
                    catch (System.Net.Sockets.SocketException) { if (DateTime.Now > until) throw new InvalidOperationException("127.0.0.1:443 stays in use by another process"); }
                }
                // Main connects to the cloud host (retrying) before it opens its processor port.
                _store = Launched.TrustLocalhost();
                // In cloud mode the terminal gets 443 as its second argument.
                Terminal = new Launched("move5000terminal.exe", TerminalPort + " 443", TerminalPort);
                // The API key is a base64 token with its '=' padding, as such keys come.
                Processor = new Launched("Fendazo5000.exe", "\"" + LocalPort + common + "|tablepayhostlocale=1|apiauthkey=S0VZMQ==|merchantid=MERCH1|gcserver=localhost\"", LocalPort, _store, 150);
            }
            Started = DateTime.Now;
        }

        public ProcessorResponseParam Send(string action, string amount, Action<ProcessorRequestParamCrDB> fill = null)
        {
            // Ids come from the counter: the first request has MessageIdentifier
            // 00000025000000000001 and RenvoliaTransactionId RT25000001.
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "00000025" + Interlocked.Increment(ref _id).ToString("000000000000"), Action = action, Amount = amount,
                TransTO = "20000", CompType = "127.0.0.1", SerialPort = TerminalPort.ToString(), IsOnline = true, CashierNumber = "7",
                RenvoliaTransactionId = "RT25" + _id.ToString("000000"),
            };
            // fill runs after the defaults, so it can override any field, as the unreachable case
            // does with SerialPort.
            if (fill != null) fill(request);
            var response = new ProcessorResponseParam();
            // The request travels as serialized XML to the processor's LocalPort, and the reply is
            // parsed back into the response object.
            response.DeSerializeXMLResponse(ProcessorTestClient.Send(LocalPort, request.SerializeRequest(), 30000));
            return response;
        }

        /// <summary>A table-side request of the stand-in ("local ..." goes to the TablePay port, "cloud ..." through the cloud host); returns the reply JSON.</summary>
        public JObject TablePay(string command, string prefix = "TABLEPAY")
        {
            // Substring(5) keeps the space after "local", so "local getTable 9 17-1006" becomes
            // "local", the TablePay port, then " getTable 9 17-1006".
            if (command.StartsWith("local ")) command = "local " + TablePayPort + command.Substring(5);
            string line = Terminal.Command(command, prefix);
            // A TABLEPAY reply has its 9-character "TABLEPAY " prefix cut off and the rest parsed
            // as JSON; any other prefix returns the raw line under "line".
            return prefix == "TABLEPAY" ? JObject.Parse(line.Substring(9)) : new JObject(new JProperty("line", line));
        }

        public void Dispose()
        {
            // The processor is disposed first, then terminal and host; a store directory that
            // cannot be deleted is left in place.
            if (Processor != null) Processor.Dispose();
            if (Terminal != null) Terminal.Dispose();
            Host.Dispose();
            try { if (_store != null) Directory.Delete(_store, true); } catch (IOException) { }
        }
    }

    public sealed class FendazoCloudFixture : FendazoFixture
    {
        public FendazoCloudFixture() : base(true)
        {
        }
    }

    /// <summary>
    /// IClassFixture has xUnit build one local-mode FendazoFixture for the class and dispose it
    /// after the last test, so every test here shares its processes, tables and counter.
    /// </summary>
    public class FendazoTests : IClassFixture<FendazoFixture>
    {
        readonly FendazoFixture _f;

        public FendazoTests(FendazoFixture f)
        {
            _f = f;
        }

        [Fact]
        public void Purchase_IsApprovedForTheRequestedAmount()
        {
            // Action 00 approves 1250 in full, with a masked card number, a six-digit auth code
            // and a cardholder receipt.
            var r = _f.Send("00", "1250");
            Assert.Equal("207", r.ResponseCode);
            Assert.Equal("0", r.RenvoliaResponseCode);
            Assert.Equal("1250", r.ApprovedAmount);
            Assert.Equal("VISA", r.CardType);
            Assert.Equal("************4242", r.CardNumber);
            Assert.Matches(@"^\d{6}$", r.AuthCode);
            Assert.StartsWith("CARDHOLDER COPY", r.TerminalReceipt);
        }

        [Fact]
        public void Purchase_ReportsTheTerminalsCashbackAmount()
        {
            var r = _f.Send("00", "1300");
            Assert.Equal("0", r.RenvoliaResponseCode);
            Assert.Equal("0", r.CashBack); // the terminal's cashback, not its tender type ("CREDIT")
        }

        [Fact]
        public void GetTable_OfAPartlyPaidCheck_ReportsItsBalanceAsRemaining()
        {
            // A 3000 check with 1000 paid must report 2000 remaining and its full 3000 as total.
            var check = new ca.renvolia.POS.POSCheck { number = "1006", tableNumber = "17", server = "9", amount = 3000 };
            check.payments.Add(1000);
            // Table 17 is added under the list's lock and only when absent, so the shared host
            // never holds it twice.
            lock (_f.Host.Tables)
                if (!_f.Host.Tables.Any(t => t.tableNumber == "17"))
                    _f.Host.Tables.Add(new ca.renvolia.POS.POSTable { tableNumber = "17", tableName = "Table 17", server = "9", checks = new System.Collections.Generic.List<ca.renvolia.POS.POSCheck> { check } });
            // Server 9 asks for table 17, check 1006, through the local table port.
            var reply = _f.TablePay("local getTable 9 17-1006");
            Assert.Equal("200", (string)reply["status"]);
            Assert.Equal(2000, (int)reply["data"]["table"]["masterCheck"]["remainingAmount"]);
            Assert.Equal(3000, (int)reply["data"]["table"]["masterCheck"]["totalAmount"]);
        }

        [Fact]
        public void GetTable_OfAPartlyPaidTable_ReportsItsBalanceAsTheTablesRemainingAmount()
        {
            // 4000 with 1500 paid: the table totals 4000 with 2500 remaining.
            var check = new ca.renvolia.POS.POSCheck { number = "1007", tableNumber = "18", server = "9", amount = 4000 };
            check.payments.Add(1500);
            lock (_f.Host.Tables)
                _f.Host.Tables.Add(new ca.renvolia.POS.POSTable { tableNumber = "18", tableName = "Table 18", server = "9", checks = new System.Collections.Generic.List<ca.renvolia.POS.POSCheck> { check } });
            var reply = _f.TablePay("local getTable 9 18-1007");
            Assert.Equal("200", (string)reply["status"]);
            Assert.Equal(4000, (int)reply["data"]["table"]["tableTotalAmount"]);
            Assert.Equal(2500, (int)reply["data"]["table"]["tableRemainingAmount"]);
        }

        [Fact]
        public void Refund_IsApproved()
        {
            // Action 10 for 500 is approved in full.
            var r = _f.Send("10", "500");
            Assert.Equal("0", r.RenvoliaResponseCode);
            Assert.Equal("500", r.ApprovedAmount);
        }

        [Fact]
        public void Correction_OfThePurchaseReference_IsApproved_Once()
        {
            var sale = _f.Send("00", "2200");
            // The correction names the sale's reference; the first is approved, and a repeat on
            // the same reference gets 462 with Renvolia code 2.
            var corrected = _f.Send("30", "2200", q => q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber);
            Assert.Equal("0", corrected.RenvoliaResponseCode);
            var again = _f.Send("30", "2200", q => q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber);
            Assert.Equal("462", again.ResponseCode);
            Assert.Equal("2", again.RenvoliaResponseCode);
        }

        [Fact]
        public void Decline_UnsupportedAndUnreachable()
        {
            // Amount 3051 is declined with 450 and 303, and action 51 is answered with -1.
            var declined = _f.Send("00", "3051");
            Assert.Equal("450", declined.ResponseCode);
            Assert.Equal("303", declined.RenvoliaResponseCode);
            Assert.Equal("-1", _f.Send("51", "").ResponseCode);
            // A fresh free port has no terminal listening; the reply then carries ResponseCode 200
            // with the communication message, so 200 alone does not mean approval.
            var down = _f.Send("00", "100", q => q.SerialPort = Launched.FreePort().ToString());
            Assert.Equal("200", down.ResponseCode);
            Assert.Equal("Communication could not be established with the payment terminal", down.Verbiage);
        }

        [Fact]
        public void GetTables_ListsTheServersChecks()
        {
            // The local class reuses the cloud class's checks with "local", so both sides are held
            // to the same answers.
            FendazoCloudTests.GetTables(_f, "local");
        }

        [Fact]
        public void GetTable_ReturnsTheCheck_AnUnknownOneIsNotFound()
        {
            FendazoCloudTests.GetTable(_f, "local");
        }
    }

    /// <summary>
    /// Built on FendazoCloudFixture, so these tests run against a cloud-mode launch.
    /// </summary>
    public class FendazoCloudTests : IClassFixture<FendazoCloudFixture>
    {
        readonly FendazoFixture _f;

        public FendazoCloudTests(FendazoCloudFixture f)
        {
            _f = f;
        }

        [Fact]
        public void GetTables_ListsTheServersChecks()
        {
            GetTables(_f, "cloud");
        }

        [Fact]
        public void GetTable_ReturnsTheCheck_AnUnknownOneIsNotFound()
        {
            GetTable(_f, "cloud");
        }

        [Fact]
        public void ApplyPayment_IsPostedToTheService()
        {
            ApplyPayment(_f, "cloud", "14-1003", "8", 4200);
        }

        internal static void GetTables(FendazoFixture _f, string side)
        {
            // Server 7 must have exactly one table, 12-1001 with 2500 remaining; the tables other
            // tests add for server 9 do not show up.
            var reply = _f.TablePay(side + " getTables 7");
            Assert.Equal("200", (string)reply["status"]);
            var table = (JObject)((JArray)reply["data"]["tables"]).Single();
            Assert.Equal("12-1001", (string)table["tableId"]);
            Assert.Equal(2500, (int)table["tableRemainingAmount"]);
        }

        internal static void GetTable(FendazoFixture _f, string side)
        {
            var reply = _f.TablePay(side + " getTable 7 12-1001");
            Assert.Equal("200", (string)reply["status"]);
            Assert.Equal(2500, (int)reply["data"]["table"]["masterCheck"]["remainingAmount"]);
            // An unknown check gives 616 with Check Not Found, while 12-1002 gives 615.
            var missing = _f.TablePay(side + " getTable 7 12-9999");
            Assert.Equal("616", (string)missing["status"]);
            Assert.Equal("Check Not Found", (string)missing["statusDesc"]);
            Assert.Equal("615", (string)_f.TablePay(side + " getTable 7 12-1002")["status"]); // settled
        }

        internal static void ApplyPayment(FendazoFixture _f, string side, string tableId, string server, int amount)
        {
            // The trailing 200 is the tip; after paying, the check's remaining amount is 0.
            var reply = _f.TablePay(side + " pay " + server + " " + tableId + " 200");
            Assert.Equal("200", (string)reply["status"]);
            Assert.Equal("Payment Posted to POS", (string)reply["statusDesc"]);
            Assert.Equal(0, (int)reply["data"]["check"]["remainingAmount"]);
            // Last, since Host.Requests keeps every request: for 14-1003 the newest postPayment
            // names check 1003 and an approved amount of 4200 + 200 tip = 4400.
            var post = _f.Host.Requests.Last(q => q.RequestType.ToString() == "postPayment");
            Assert.Equal(tableId.Split('-')[1], post.Check);
            Assert.Equal((amount + 200).ToString(), post.PaymentResponse.ApprovedAmount);
            Assert.Equal("200", post.PaymentResponse.Tip);
            Assert.Equal("VISA", post.PaymentResponse.CardType);
            Assert.Equal("M5000-01", post.TerminalSerialNumber);
        }

        [Fact]
        public void Cloud_AuthenticatesThenSendsAnEchoEvery30Seconds()
        {
            // The authentication line must already be in the terminal's output before any waiting.
            Assert.Contains(_f.Terminal.Lines(), l => l == "AUTH 200 MERCH1");
            // Sleeps until 33 s after Started, or not at all if that time has passed, which leaves
            // 3 s beyond the 30-second echo interval.
            Thread.Sleep(_f.Started.AddSeconds(33) - DateTime.Now > TimeSpan.Zero ? _f.Started.AddSeconds(33) - DateTime.Now : TimeSpan.Zero);
            Assert.Contains(_f.Terminal.Lines(), l => l == "ECHO MERCH1");
        }
    }
}
