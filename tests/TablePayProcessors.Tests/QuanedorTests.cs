/*
 * Runs the Quanedor processor as three child processes against one SPSI terminal program and a
 * TablePayHostPeer: the main instance with TablePay settings, and two instances on TipPort and
 * MailPort that differ from it by one flag each and carry no TablePay settings. Send posts
 * serialized processor requests to the main port or to a port the caller picks. TablePay has the
 * terminal program open a table-side request to the main instance's TablePay listener, which
 * consults the host peer. Because the host peer's ProcessorPort is the main port, a batch close
 * asked from the table comes back to that same processor as action 51.
 */
using System;
using System.Linq;
using System.Threading;
using ca.renvolia.TablePay;
using Xunit;
using ZenbeVia;
using ZenbeVia.Tests;

namespace TablePayProcessors.Tests
{
    /// <summary>008 (ca.renvolia.paymentprocessors.Quanedor) started as the service launches it, against the SPSI terminal stand-in.</summary>
    public sealed class QuanedorFixture : IDisposable
    {
        public Launched Terminal;
        public readonly TablePayHostPeer Host = new TablePayHostPeer();
        public readonly int TerminalPort = Launched.FreePort(), Port = Launched.FreePort(), TipPort = Launched.FreePort(), MailPort = Launched.FreePort(), TablePayPort = Launched.FreePort();
        readonly System.Collections.Generic.List<Launched> _processors = new System.Collections.Generic.List<Launched>();
        int _id;

        public QuanedorFixture()
        {
            try { Start(); } catch { Dispose(); throw; }
        }

        void Start()
        {
            Terminal = new Launched("spsiterminal.exe", TerminalPort.ToString(), TerminalPort);
            // Unlike the Ingenico launch, tablepayport is completed inside the string itself; the
            // host port comes from the peer created with the fixture.
            string tablePay = "|enabletablepay=true|tablepayhostip=127.0.0.1|tablepayhostport=" + Host.Port + "|tablepayip=127.0.0.1|tablepayport=" + TablePayPort + "|tablepaycomtype=TCP";
            _processors.Add(new Launched("ca.renvolia.paymentprocessors.Quanedor.exe", "\"" + Port + "|||||FALSE|FALSE|||0||FALSE|FALSE|3" + tablePay + "\"", Port));
            _processors.Add(new Launched("ca.renvolia.paymentprocessors.Quanedor.exe", "\"" + TipPort + "|||||FALSE|FALSE|||0||TRUE|FALSE|3\"", TipPort));
            _processors.Add(new Launched("ca.renvolia.paymentprocessors.Quanedor.exe", "\"" + MailPort + "|||||FALSE|FALSE|||0||FALSE|TRUE|3\"", MailPort));
            // Set after the launches so the host peer forwards ADMIN_CLOSEBATCH, as action 51 with
            // the TablePay token, to the main instance.
            Host.ProcessorPort = Port;
        }

        public ProcessorResponseParam Send(string action, string amount, Action<ProcessorRequestParamCrDB> fill = null, int port = 0)
        {
            // The third call, for example, gives MessageIdentifier 00000008000000000003 and
            // InvoiceNumber INV3; a fill callback runs afterwards and can overwrite any of these.
            var request = new ProcessorRequestParamCrDB
            {
                MessageIdentifier = "00000008" + Interlocked.Increment(ref _id).ToString("000000000000"), Action = action, Amount = amount,
                TransTO = "20000", CompType = "127.0.0.1", SerialPort = TerminalPort.ToString(), IsOnline = true, InvoiceNumber = "INV" + _id,
            };
            if (fill != null) fill(request);
            var response = new ProcessorResponseParam();
            // A port of 0 means the main instance; the tip and mail tests pass their own port
            // here.
            response.DeSerializeXMLResponse(ProcessorTestClient.Send(port == 0 ? Port : port, request.SerializeRequest(), 30000));
            return response;
        }

        /// <summary>The terminal stand-in's table-side request to 008's TablePay listener; returns its final reply line.</summary>
        public string TablePay(string command)
        {
            string[] w = command.Split(' ');
            return Terminal.Command(w[0] + " 127.0.0.1 " + TablePayPort + " " + string.Join(" ", w.Skip(1)), "TABLEPAY");
        }

        public void Dispose()
        {
            foreach (var p in _processors) p.Dispose();
            if (Terminal != null) Terminal.Dispose();
            Host.Dispose();
        }
    }

    public class QuanedorTests : IClassFixture<QuanedorFixture>
    {
        readonly QuanedorFixture _f;

        public QuanedorTests(QuanedorFixture f)
        {
            _f = f;
        }

        [Fact]
        public void Sale_IsApprovedForTheRequestedAmount_WithBothReceiptParts()
        {
            var r = _f.Send("00", "1250");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1250", r.ApprovedAmount);
            Assert.Matches(@"^\d{6}$", r.AuthCode);
            Assert.Equal("VISA", r.CardType);
            Assert.StartsWith("CUSTOMER COPY", r.TerminalReceipt);
            Assert.Contains("AMOUNT 12.50", r.MerchantReceipt);
            Assert.Equal("2", r.CardEntryMode);
        }

        [Fact]
        public void SaleWithTip_ApprovesAmountPlusTheTerminalsTip()
        {
            var r = _f.Send("00", "2000", null, _f.TipPort);
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("200", r.Tip);
            Assert.Equal("2200", r.ApprovedAmount);
        }

        [Fact]
        public void TelephoneMailOrder_UsesService04()
        {
            var r = _f.Send("00", "3300", null, _f.MailPort);
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("3300", r.ApprovedAmount);
            // Lines starting with << are ones the terminal program logged as received; the test
            // looks for the approved amount inside the |1304|01 field of the request the MailPort
            // instance sent.
            Assert.Contains(_f.Terminal.Lines(), l => l.StartsWith("<< ") && l.Contains("|1304|01" + r.ApprovedAmount + "|"));
        }

        [Fact]
        public void Refund_IsApproved()
        {
            var r = _f.Send("10", "450", q => { q.VoidOrigAthCode = "123456"; q.VoidOrigInvoiceNo = "INV1"; });
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("450", r.ApprovedAmount);
            Assert.Contains("REFUND", r.TerminalReceipt);
        }

        [Fact]
        public void Void_OfTheSaleReference_IsApproved_AnUnknownReferenceIsATerminalError()
        {
            var sale = _f.Send("00", "990");
            // The void is matched by the sale's TransactionReferenceNumber; sending the same
            // reference a second time gets the terminal's L41 error, so a reference can be voided
            // only once.
            var voided = _f.Send("30", "990", q => q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber);
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("990", voided.ApprovedAmount);
            var again = _f.Send("30", "990", q => q.VoidOrigTrxRefNumber = sale.TransactionReferenceNumber);
            Assert.Equal("2", again.ResponseCode);
            Assert.Equal("Terminal Error: code L41", again.Verbiage);
        }

        [Fact]
        public void BatchTotals_ThenBatchClose_ReportTheBatchAndStartANewOne()
        {
            // The sale comes first so the batch holds a transaction; after the close, a totals
            // request reports the next batch, so a close with BatchNo 4 is followed by totals with
            // BatchNo 5.
            _f.Send("00", "500");
            var totals = _f.Send("55", "");
            Assert.Equal("0", totals.ResponseCode);
            Assert.StartsWith("BATCH TOTALS", totals.TerminalReceipt);
            var close = _f.Send("51", "");
            Assert.Equal("0", close.ResponseCode);
            Assert.Contains("BATCH CLOSED", close.MerchantReceipt);
            Assert.Equal(int.Parse(close.BatchNo) + 1, int.Parse(_f.Send("55", "").BatchNo));
        }

        [Fact]
        public void Ping_ReportsTheTerminalUp()
        {
            Assert.Equal("0", _f.Send("29", "").ResponseCode);
        }

        [Fact]
        public void OfflineMode_SendsTheOfflineAuth_ManualEntry_ForcesKeyedEntry()
        {
            // Offline, the processor passes OfflineAuthorizationNumber back as the auth code, and
            // UseManualCardEntry makes the entry mode 3 where the online sale gets 2; without the
            // number the request fails on SPSI_AUTHOR_NUM.
            var offline = _f.Send("00", "900", q => { q.IsOnline = false; q.OfflineAuthorizationNumber = "654321"; q.UseManualCardEntry = true; });
            Assert.Equal("0", offline.ResponseCode);
            Assert.Equal("654321", offline.AuthCode);
            Assert.Equal("3", offline.CardEntryMode);
            var missing = _f.Send("00", "900", q => q.IsOnline = false);
            Assert.Equal("2", missing.ResponseCode);
            Assert.Equal("Mantory Field missing: SPSI_AUTHOR_NUM", missing.Verbiage);
        }

        [Fact]
        public void TablePayBatchClose_FromTheTerminal_ClosesItsBatchThroughTheProcessor()
        {
            // The close travels from the terminal program to the processor's TablePay listener,
            // then to the host peer as ADMIN_CLOSEBATCH, then back to the main instance as action
            // 51; it succeeds only if that batch close returns 0 there.
            string reply = _f.TablePay("close");
            Assert.Contains(" 73=03 11=000", reply);
        }

        [Theory]
        [InlineData("check 1002 7", "C02")] // settled
        [InlineData("check 1001 8", "C05")] // another server's check
        [InlineData("pos 02", "C03")]       // unsupported request
        [InlineData("check 0 99", "C03")]   // lookup error without a code of its own (no checks for the server)
        public void TablePayErrors_MapToTheTerminalsCodes(string command, string code)
        {
            // In check 0 99 the host peer treats check 0 as no check, so the request becomes a
            // server query for 99 that matches nothing and ends in ERROR_NOCHECKSFORSERVER.
            Assert.EndsWith(" 11=" + code, _f.TablePay(command));
        }

        [Fact]
        public void TablePayRequest_InTwoSegments_IsReadWhole()
        {
            const char FS = '\x1c';
            // Fields are separated by the FS control character, and the frame is split after its
            // second field so the listener has to join two reads.
            string first = FS + "7412" + FS + "0902", rest = FS + "7301" + FS + "721002" + FS + "307"; // check 1002 of server 7: settled
            using (var client = new System.Net.Sockets.TcpClient("127.0.0.1", _f.TablePayPort))
            {
                var stream = client.GetStream();
                stream.ReadTimeout = 30000;
                int length = first.Length + rest.Length;
                // A two-byte big-endian length comes first: first is 10 characters and rest is 16,
                // so the length 26 is sent as bytes 0 and 26.
                stream.Write(new[] { (byte)(length >> 8), (byte)length }, 0, 2);
                stream.Write(System.Text.Encoding.ASCII.GetBytes(first), 0, first.Length);
                Thread.Sleep(300);
                stream.Write(System.Text.Encoding.ASCII.GetBytes(rest), 0, rest.Length);
                var reply = new byte[2048];
                // The loop reads until the two length bytes are in, then until the whole frame
                // they announce has arrived, or until the stream ends.
                int read = 0, n;
                while ((read < 2 || read < 2 + (reply[0] << 8 | reply[1])) && (n = stream.Read(reply, read, reply.Length - read)) > 0) read += n;
                string text = System.Text.Encoding.ASCII.GetString(reply, 2, read - 2);
                Assert.Contains(FS + "7412", text);
                Assert.Contains(FS + "11C02", text);
            }
        }

        [Fact]
        public void TerminalReplies_InTwoSegments_AreReadWhole()
        {
            // SerialPort points at the port ProcessorProcess.SplitRelay returns for the terminal
            // rather than at the terminal itself, so the sale must still finish whole when the
            // replies pass through that relay.
            var r = _f.Send("00", "1350", q => q.SerialPort = PayLinq.Tests.ProcessorProcess.SplitRelay(_f.TerminalPort).ToString());
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1350", r.ApprovedAmount);
            Assert.StartsWith("CUSTOMER COPY", r.TerminalReceipt);
        }

        [Fact]
        public void Decline_AndUnsupportedAction_AndUnreachableTerminal()
        {
            var declined = _f.Send("00", "2051");
            Assert.Equal("2", declined.ResponseCode);
            Assert.Equal("Declined", declined.Verbiage);
            Assert.Equal("051", declined.TransStatus);
            var menu = _f.Send("41", "");
            Assert.Equal("-1", menu.ResponseCode);
            Assert.Equal("Unsupported functionality: 41", menu.Verbiage);
            // A fresh free port has no listener, so the terminal is unreachable and the code is
            // 200.
            var down = _f.Send("00", "100", q => q.SerialPort = Launched.FreePort().ToString());
            Assert.Equal("200", down.ResponseCode);
        }

        [Fact]
        public void SilentTerminal_IsAProcessingErrorAfterTheTransactionTimeout()
        {
            var silent = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            silent.Start();
            try
            {
                // The listener is started but never accepts or answers, so the connection succeeds
                // and then nothing comes back; a TransTO of 2000 keeps the wait short.
                var r = _f.Send("00", "100", q => { q.SerialPort = ((System.Net.IPEndPoint)silent.LocalEndpoint).Port.ToString(); q.TransTO = "2000"; });
                Assert.Equal("2", r.ResponseCode);
                Assert.Equal("Processing Error", r.Verbiage);
            }
            finally
            {
                silent.Stop();
            }
        }
    }
}
