/*
 * Runs the Ingenico_ict250_TablePay processor as two child processes against one SPSI terminal
 * program and a TablePayHostPeer, and drives it from two sides. Pat runs the PAT terminal program
 * once per call against the plain or TLS table listener, while Send posts serialized processor
 * requests to the plain instance's processor port. Table-side queries go from the PAT program
 * through the processor to the host peer, so tests check both the PAT reply and Host.Requests.
 * xUnit builds one fixture for the class and runs tests one at a time, so the peer's tables and
 * the request counter carry over between tests.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

namespace TablePayProcessors.Tests
{
    /// <summary>021 (Ingenico_ict250_TablePay) started as the service launches it: PAT listener plain and TLS, processor port against the SPSI terminal stand-in.</summary>
    public sealed class IngenicoFixture : IDisposable
    {
        static readonly string Bin = Path.GetDirectoryName(new Uri(typeof(IngenicoFixture).Assembly.CodeBase).LocalPath);
        public Launched Terminal;
        public readonly TablePayHostPeer Host = new TablePayHostPeer();
        /// <summary>
        /// Each port comes from Launched.FreePort: the plain instance uses Port and PatPort, the
        /// TLS instance uses TlsPort and PatTlsPort, and TerminalPort goes to the terminal program
        /// and into each request as SerialPort.
        /// </summary>
        public readonly int TerminalPort = Launched.FreePort(), Port = Launched.FreePort(), TlsPort = Launched.FreePort(), PatPort = Launched.FreePort(), PatTlsPort = Launched.FreePort();
        readonly System.Collections.Generic.List<Launched> _processors = new System.Collections.Generic.List<Launched>();
        int _id;

        public IngenicoFixture()
        {
            // If a launch fails, the processes already started are stopped before the exception
            // propagates, because a fixture whose constructor throws is never disposed.
            try { Start(); } catch { Dispose(); throw; }
        }

        void Start()
        {
            Terminal = new Launched("spsiterminal.exe", TerminalPort.ToString(), TerminalPort);
            // The string ends with an empty tablepayport=, so the PAT port appended after it
            // completes that setting, and tablepayhostport aims the processor at the host peer.
            string tablePay = "|enabletablepay=true|tablepayhostip=127.0.0.1|tablepayhostport=" + Host.Port + "|tablepayip=127.0.0.1|tablepaycomtype=TCP|tablepayport=";
            // The whole argument is quoted so the '|'-separated settings arrive as one argument;
            // only this instance adds usesslforterminals=false, which makes its PAT listener the
            // plain one, and the second instance's listener is the one Pat reaches with tls.
            _processors.Add(new Launched("Ingenico_ict250_TablePay.exe", "\"" + Port + "|||||FALSE|TRUE|||0||FALSE|FALSE|3" + tablePay + PatPort + "|usesslforterminals=false\"", Port));
            _processors.Add(new Launched("Ingenico_ict250_TablePay.exe", "\"" + TlsPort + "|||||FALSE|TRUE|||0||FALSE|FALSE|3" + tablePay + PatTlsPort + "\"", TlsPort));
        }

        /// <summary>Runs the PAT terminal stand-in once and returns its output lines.</summary>
        public string[] Pat(bool tls, string command)
        {
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, "patterminal.exe") + "\" 127.0.0.1 " + (tls ? PatTlsPort + " tls " : PatPort + " plain ") + command)
            {
                UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = Bin
            };
            using (var p = Process.Start(psi))
            {
                // Standard output is read to its end before waiting, so the child cannot block on
                // a full pipe; a run longer than 30 seconds fails the test.
                string output = p.StandardOutput.ReadToEnd();
                Assert.True(p.WaitForExit(30000));
                return output.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
            }
        }

        public ProcessorResponseParam Send(string action, string amount, Action<ProcessorRequestParamCrDB> fill = null)
        {
            // The first call gives MessageIdentifier 00000021000000000001 and InvoiceNumber ING1;
            // the counter keeps rising across tests because the fixture is shared.
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "00000021" + Interlocked.Increment(ref _id).ToString("000000000000"), Action = action, Amount = amount,
                TransTO = "20000", CompType = "127.0.0.1", SerialPort = TerminalPort.ToString(), IsOnline = true, InvoiceNumber = "ING" + _id,
            };
            if (fill != null) fill(request);
            var response = new ProcessorResponseParam();
            response.DeSerializeXMLResponse(ProcessorTestClient.Send(Port, request.SerializeRequest(), 30000));
            return response;
        }

        public void Dispose()
        {
            foreach (var p in _processors) p.Dispose();
            if (Terminal != null) Terminal.Dispose();
            Host.Dispose();
        }
    }

    public class IngenicoTests : IClassFixture<IngenicoFixture>
    {
        readonly IngenicoFixture _f;

        public IngenicoTests(IngenicoFixture f)
        {
            _f = f;
        }

        [Fact]
        public void CheckQuery_IsAnsweredFromTheService()
        {
            string reply = _f.Pat(false, "check 7 1001").Single();
            Assert.Contains("RESP=000", reply);
            // 1001 is on table 12 with server 7 and no payment, so none of the host peer's error
            // branches apply and it returns table 12 holding just that check.
            Assert.Contains("TINFO=12|Table 12|1|1001|2500|0|", reply);
            // Requests keeps every request seen by the shared fixture, so Last picks this test's
            // query; the serial and MID are not set here but come from the PAT program.
            var query = _f.Host.Requests.Last(q => q.Check == "1001");
            Assert.Equal("query", query.RequestType.ToString());
            Assert.Equal("PAT0001", query.TerminalSerialNumber);
            Assert.Equal("M123", query.ExtendedProperties.MID);
        }

        [Fact]
        public void TablesQuery_OverTls_ListsTheClerksOpenChecks()
        {
            string reply = _f.Pat(true, "tables 7").Single();
            // With a server and no check, the host peer keeps server 7's checks whose balance is
            // above zero; 1002 is fully paid, 1800 of 1800, so only 1001 remains and the count is
            // 1.
            Assert.Contains("TCNT=1 TINFO=12|Table 12|1|1001|2500|0| RESP=000", reply);
        }

        [Theory]
        [InlineData("check 7 9999", "RESP=810")] // not found
        [InlineData("check 7 1002", "RESP=856")] // settled
        [InlineData("check 8 1001", "RESP=809")] // another clerk's check
        [InlineData("tables 5", "RESP=809")]     // no checks for the clerk
        public void QueryErrors_AreTranslatedToPatCodes(string command, string code)
        {
            // The host peer tests not-found, then wrong server, then settled, in that order, so
            // each command meets exactly one branch; tables 5 matches no check and falls to
            // ERROR_NOCHECKSFORSERVER.
            Assert.Contains(code, _f.Pat(false, command).Single());
        }

        [Fact]
        public void CheckInUseOnAnotherTerminal_IsRefused_NotAccepted()
        {
            var check = new ca.renvolia.POS.POSCheck { number = "1005", tableNumber = "16", server = "9", amount = 3100, servicingTerminalId = "PAT0002" };
            // The fixture outlives this test, so table 16 is added only once; its check has server
            // 9 and no payment, so only the servicingTerminalId branch, PAT0002 against the
            // requester's PAT0001, can refuse it.
            lock (_f.Host.Tables)
                if (!_f.Host.Tables.Any(t => t.tableNumber == "16"))
                    _f.Host.Tables.Add(new ca.renvolia.POS.POSTable { tableNumber = "16", tableName = "Table 16", server = "9", checks = new System.Collections.Generic.List<ca.renvolia.POS.POSCheck> { check } });
            string reply = _f.Pat(false, "check 9 1005").Single();
            Assert.Contains("RESP=101", reply); // ERROR_TABLEINUSE has no PAT code of its own: 101 (cancelled), not 0 (accepted)
        }

        [Fact]
        public void ProcessorPort_Sale_IsApprovedOnTheTerminal()
        {
            var r = _f.Send("00", "1875");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1875", r.ApprovedAmount);
            Assert.Equal("VISA", r.CardType);
            Assert.StartsWith("CUSTOMER COPY", r.TerminalReceipt);
        }

        [Fact]
        public void ProcessorPort_RefundAndVoid_AreApproved()
        {
            Assert.Equal("0", _f.Send("10", "600", q => q.VoidOrigAthCode = "111111").ResponseCode);
            var sale = _f.Send("00", "800");
            var voided = _f.Send("30", "800", q => q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber);
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("800", voided.ApprovedAmount);
        }

        [Fact]
        public void ProcessorPort_BatchClose_AndPing()
        {
            var close = _f.Send("51", "");
            Assert.Equal("0", close.ResponseCode);
            Assert.Contains("BATCH CLOSED", close.MerchantReceipt);
            Assert.Equal("0", _f.Send("29", "").ResponseCode);
        }

        [Fact]
        public void ProcessorPort_DeclineUnsupportedAndUnreachable()
        {
            var declined = _f.Send("00", "1051");
            Assert.Equal("2", declined.ResponseCode);
            Assert.Equal("051", declined.TransStatus);
            Assert.Equal("-1", _f.Send("41", "").ResponseCode);
            // A newly chosen free port has no listener, so the processor cannot reach a terminal
            // there and answers 200.
            Assert.Equal("200", _f.Send("00", "100", q => q.SerialPort = Launched.FreePort().ToString()).ResponseCode);
        }
    }
}
