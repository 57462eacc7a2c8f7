/*
 * Drives the NUA processor through the shared "ws" fixture: each test sends one request with a
 * processor key, an action code and an amount, optionally edited by a callback, and checks the
 * parsed response. Some tests also read the terminal's log to check the JSON the processor sent
 * it. The fixture is created once for the collection and runs one terminal process, so
 * transactions from earlier tests stay on that terminal. Tests that depend on the terminal's state
 * set that state up themselves first.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace WsProcessors.Tests
{
    /// <summary>022 IngenicoNUA against the NUA-style terminal stand-in (ws://127.0.0.1:port/).</summary>
    [Collection("ws")]
    public class IngenicoNUATests
    {
        /// <summary>
        /// One instance serves the whole "ws" collection: xUnit creates it before the first test
        /// and disposes it after the last, so its processes and terminal log outlive each test.
        /// </summary>
        readonly WsFixture _ws;

        public IngenicoNUATests(WsFixture ws)
        {
            _ws = ws;
        }

        [Fact]
        public void Sale_IsApprovedForTheRequestedAmount()
        {
            var r = _ws.Send("nua", "00", "1234");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("1234", r.ApprovedAmount);
            Assert.Equal(6, r.AuthCode.Length);
            Assert.Equal("VISA", r.CardType);
            Assert.Equal("I", r.CardEntryMode);
            Assert.NotEmpty(r.InvoiceNo);
        }

        [Fact]
        public void EbtSale_SendsASaleOfTheAmount_InTheLaunchCurrency()
        {
            // "nua-noreceipt" is launched without CountryCode, so the currency in the sent JSON is
            // the one that launch ends up with. Last picks the newest request line, which is this
            // test's because test parallelization is disabled for the assembly.
            Assert.Equal("1500", _ws.Send("nua-noreceipt", "00", "1500", q => q.IsEBT = true).ApprovedAmount);
            Assert.Contains("\"txn_type\":\"sale\",\"amount\":{\"transaction_amount\":{\"value\":1500,\"currency\":840}}",
                _ws.TerminalLog().Last(l => l.Contains("NUA <- ")));
        }

        [Fact]
        public void Refund_IsApproved()
        {
            var r = _ws.Send("nua", "10", "2500");
            Assert.Equal("0", r.ResponseCode);
            Assert.Equal("2500", r.ApprovedAmount);
        }

        [Fact]
        public void Void_SendsTheSaleReference_AndASecondVoidIsRefusedAsMissing()
        {
            var sale = _ws.Send("nua", "00", "4000");
            var refNum = sale.TransactionReferenceNumber;

            // The void carries no amount, so the 4000 asserted next can only come back from the
            // original sale found by its reference.
            var voided = _ws.Send("nua", "30", "", q => q.VoidOrigTrxRefNumber = refNum);
            Assert.Equal("0", voided.ResponseCode);
            Assert.Equal("4000", voided.ApprovedAmount);

            // The same reference is sent again after the sale was voided, and the processor
            // reports that as "12".
            var again = _ws.Send("nua", "30", "", q => q.VoidOrigTrxRefNumber = refNum);
            Assert.Equal("12", again.ResponseCode);
        }

        [Fact]
        public void Settlement_ClosesTheBatch_ThenReportsItEmpty()
        {
            // A sale first makes the batch non-empty whatever earlier tests settled, so the first
            // settlement has something to close.
            _ws.Send("nua", "00", "700");
            var closed = _ws.Send("nua", "51", "");
            Assert.Equal("0", closed.ResponseCode);
            Assert.Equal("Approved", closed.Verbiage);

            var empty = _ws.Send("nua", "51", "");
            Assert.Equal("0", empty.ResponseCode);
            Assert.Equal("Batch Empty", empty.Verbiage);
        }

        [Fact]
        public void PrintReceipt_IsRequestedUnlessDisabledAtLaunch()
        {
            Assert.Equal("0", _ws.Send("nua", "00", "1111").ResponseCode);
            Assert.Equal("0", _ws.Send("nua-noreceipt", "00", "2222").ResponseCode);

            var log = _ws.TerminalLog();
            // The two requests are told apart by the amount values in the logged JSON.
            Assert.Contains("\"print_receipt\":true", log.Last(l => l.Contains("NUA <- ") && l.Contains("\"value\":1111")));
            Assert.DoesNotContain("print_receipt", log.Last(l => l.Contains("NUA <- ") && l.Contains("\"value\":2222")));
        }

        [Fact]
        public void Decline_ComesFromTxnStatus()
        {
            var r = _ws.Send("nua", "00", "1051");
            Assert.Equal("303", r.ResponseCode);
            Assert.Equal("DECLINED", r.Verbiage);
        }

        [Fact]
        public void ErrorEvents_MapCancelAndInputTimeout()
        {
            var cancelled = _ws.Send("nua", "00", "1052");
            Assert.Equal("300", cancelled.ResponseCode);
            Assert.Equal("Cancelled by user", cancelled.Verbiage);

            Assert.Equal("305", _ws.Send("nua", "00", "1053").ResponseCode);
        }

        [Fact]
        public void NoResult_IsTerminalNotResponding()
        {
            // TransTO under 2 s leaves no time to read the result.
            Assert.Equal("314", _ws.Send("nua", "00", "1500", q => q.TransTO = "1500").ResponseCode);
            // Nothing listens: four connect attempts fail.
            var unreachable = _ws.Send("nua", "00", "1500", q => q.SerialPort = "1");
            // SerialPort carries the terminal's TCP port here, with CompType as its host, so
            // overriding it points the processor at another port.
            Assert.Equal("314", unreachable.ResponseCode);
            Assert.Contains("Unable to communicate", unreachable.Verbiage);
        }

        [Fact]
        public void ATerminalThatAcceptsButNeverAnswers_EndsWithinTransTO()
        {
            // A terminal that completes the WebSocket handshake and then stays silent.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var silent = Task.Run(() =>
            {
                using (var client = listener.AcceptTcpClient())
                {
                    var stream = client.GetStream();
                    var buffer = new byte[4096];
                    string head = "";
                    // Reads until the blank line that ends the HTTP upgrade headers, joining
                    // headers that arrive over several reads.
                    while (!head.Contains("\r\n\r\n"))
                        head += Encoding.ASCII.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length));
                    // 18 is the length of "Sec-WebSocket-Key:", so Substring leaves only the key
                    // value.
                    string key = head.Split(new[] { "\r\n" }, StringSplitOptions.None).First(l => l.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase)).Substring(18).Trim();
                    // The handshake answer is base64 of SHA-1 over the key plus the fixed
                    // WebSocket GUID; with a wrong value the client would reject the upgrade
                    // instead of waiting.
                    string accept = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(key + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
                    byte[] reply = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept + "\r\n\r\n");
                    stream.Write(reply, 0, reply.Length);
                    // Drains whatever the processor sends without ever replying, until it closes
                    // the connection or the read fails.
                    try { while (stream.Read(buffer, 0, buffer.Length) > 0) { } } catch (System.IO.IOException) { }
                }
            });
            try
            {
                // TransTO 5000 sits well below the 40 s read timeout the fixture's Send uses.
                var r = _ws.Send("nua", "00", "1500", q => { q.SerialPort = ((IPEndPoint)listener.LocalEndpoint).Port.ToString(); q.TransTO = "5000"; });
                Assert.Equal("314", r.ResponseCode);
            }
            finally
            {
                // Stopping the listener in finally frees the port even when the assertion fails.
                listener.Stop();
            }
        }

        [Fact]
        public void UnsupportedAction_IsRefused()
        {
            var r = _ws.Send("nua", "17", "100");
            // This processor refuses unknown actions with "-1" and names the action in the
            // verbiage, while the tsi processor answers "310" for the same case.
            Assert.Equal("-1", r.ResponseCode);
            Assert.Equal("Unsupported functionality: 17", r.Verbiage);
        }
    }
}
