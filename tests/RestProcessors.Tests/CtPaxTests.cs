/*
 * Runs a payment processor executable through ProcessorHost against HTTPS gateways on loopback and
 * checks the tagged replies it returns. CtPaxFixture starts one gateway with CtPaxGateway.Start
 * and one processor pointed at it, and xUnit shares that pair across all tests in CtPaxTests. Two
 * tests instead start their own processor, one against a one-request gateway and one against a
 * listener that never answers. Req builds each request, Send delivers it and Tag reads single
 * reply fields, so a later request can be built from an earlier reply.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Text;
using System.Threading;
using StandIns;
using Xunit;
using static RestProcessors.Tests.ProcessorHost;

namespace RestProcessors.Tests
{
    /// <summary>Processor 002 (CT PAX) against the REST gateway stand-in.</summary>
    public sealed class CtPaxFixture : IDisposable
    {
        /// <summary>
        /// Field initialisers run before the constructor body, so the gateway and the launch line
        /// both see this port.
        /// </summary>
        public readonly int GatewayPort = FreePort();
        readonly IDisposable _gateway;
        public readonly ProcessorHost Processor;

        public CtPaxFixture()
        {
            _gateway = CtPaxGateway.Start(GatewayPort, StandInCertificate());
            // The lambda receives the processor's own port and puts it in front of the
            // pipe-separated launch line, whose second field names the gateway on localhost.
            Processor = new ProcessorHost("ca.renvolia.paymentprocessors.CT.PAX.exe",
                port => port + "|localhost:" + GatewayPort + "||||FALSE|FALSE|||1||FALSE|FALSE|3|apiAuthKey=K123|companyId=42|merchantId=M777", true);
        }

        public void Dispose() { Processor.Dispose(); _gateway.Dispose(); }
    }

    public class CtPaxTests : IClassFixture<CtPaxFixture>
    {
        readonly CtPaxFixture _f;
        public CtPaxTests(CtPaxFixture f) { _f = f; }

        /// <summary>
        /// SerialPort carries the gateway port and CompType its host. RenvoliaTransactionId is the
        /// id prefixed with RT, so id 1001 gives RT1001.
        /// </summary>
        string Req(string action, int amount, string id, string extra = "", int timeout = 20000)
        {
            return "<ReqInfo><MessageIdentifier>" + id + "</MessageIdentifier><Amount>" + amount + "</Amount><Action>" + action +
                "</Action><TransTO>" + timeout + "</TransTO><CompType>localhost</CompType><SerialPort>" + _f.GatewayPort +
                "</SerialPort><CustomParam><MerchantTerminalId>T9</MerchantTerminalId></CustomParam><CashierNumber>7</CashierNumber>" +
                "<RenvoliaTransactionId>RT" + id + "</RenvoliaTransactionId><BatchNumber>1</BatchNumber>" + extra + "</ReqInfo>";
        }

        [Fact]
        public void Purchase_IsApprovedForTheRequestedAmount()
        {
            string r = _f.Processor.Send(Req("00", 1250, "1001"));
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("1250", Tag(r, "ProcessAmt"));
            Assert.Equal("1001", Tag(r, "InvoiceNo"));
            Assert.Matches("^[0-9]{6}$", Tag(r, "ProviderTransID"));
            Assert.Equal("VISA", Tag(r, "CardCode"));
            Assert.Equal("I", Tag(r, "CardEntryMode"));
        }

        [Fact]
        public void Refund_IsApproved()
        {
            string r = _f.Processor.Send(Req("10", 2000, "1002"));
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("2000", Tag(r, "ProcessAmt"));
        }

        [Fact]
        public void Void_FindsTheOriginalByInvoiceAndTransactionNumber()
        {
            string sale = _f.Processor.Send(Req("00", 4200, "1003"));
            // The void quotes the sale's invoice number and the reference number read from the
            // sale's reply, and it expects the sale's 4200 and invoice back.
            string r = _f.Processor.Send(Req("30", 0, "1004", "<VoidOrigInvoiceNo>1003</VoidOrigInvoiceNo><VoidOrigTrxRefNumber>" +
                Tag(sale, "TransactionReferenceNumber") + "</VoidOrigTrxRefNumber>"));
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("4200", Tag(r, "ProcessAmt"));
            Assert.Equal("1003", Tag(r, "InvoiceNo"));
        }

        [Fact]
        public void BatchClose_PrintsTheBatchTotal()
        {
            _f.Processor.Send(Req("51", 0, "1005"));
            _f.Processor.Send(Req("00", 1500, "1006"));
            _f.Processor.Send(Req("10", 500, "1007"));
            // The expected total 00000001000 is 1500 minus 500, zero-padded to eleven digits.
            // Because the fixture's processor is shared, this holds only if the batch contains
            // just the two requests sent after the first one.
            string r = _f.Processor.Send(Req("53", 0, "1008"));
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Contains("Batch Close", Tag(r, "MerchantReceipt"));
            Assert.Contains("Batch Total: 00000001000", Tag(r, "MerchantReceipt"));
        }

        [Fact]
        public void Declines_MapTheGatewayReturnCode()
        {
            // The amounts 1251, 1252 and 1253 each draw a different non-approval from the gateway.
            // The first is checked on ResponseCode and the other two on RenvoliaResponseCode.
            string declined = _f.Processor.Send(Req("00", 1251, "1101"));
            Assert.Equal("200", Tag(declined, "ResponseCode"));
            Assert.Equal("DECLINED", Tag(declined, "Verbiage"));
            string cancelled = _f.Processor.Send(Req("00", 1252, "1102"));
            Assert.Equal("300", Tag(cancelled, "RenvoliaResponseCode"));
            string timedOut = _f.Processor.Send(Req("00", 1253, "1103"));
            Assert.Equal("305", Tag(timedOut, "RenvoliaResponseCode"));
        }

        [Fact]
        public void Refusals_UnknownActionAndShortTransactionId()
        {
            string r = _f.Processor.Send(Req("41", 100, "1201"));
            Assert.Equal("-1", Tag(r, "ResponseCode"));
            Assert.Equal("Unsupported functionality: 41", Tag(r, "Verbiage"));
            // Replacing RT1202 with R leaves a one-character transaction id, which the processor
            // refuses.
            r = _f.Processor.Send(Req("00", 100, "1202").Replace("<RenvoliaTransactionId>RT1202<", "<RenvoliaTransactionId>R<"));
            Assert.Equal("-1", Tag(r, "ResponseCode"));
        }

        [Fact]
        public void ApprovalWithoutAccountType_IsApproved_AndALongCashierNumberIsCutToItsFirstEightDigits()
        {
            string payload = null;
            // A gateway whose approval leaves accountType out (as a terminal may leave fields blank).
            int gatewayPort = OneRequestGateway(body =>
            {
                // "payload=" is eight characters long, so the Substring skips exactly the field
                // name and takes everything after it. That remainder is base64 text, decoded here
                // into the request the processor built.
                payload = Encoding.UTF8.GetString(Convert.FromBase64String(body.Substring(body.IndexOf("payload=") + 8)));
                // This JSON has no accountType field, and the test still expects an approval.
                return "{\"returnCode\":\"00\",\"terminalDisp\":\"APPROVED\",\"cardType\":\"V\",\"amount\":\"00000001250\",\"invoiceNumber\":\"000000001401\"," +
                    "\"authorizationNumber\":\"654321\",\"transactionNumber\":\"000000000001\",\"batchNumber\":\"0001\",\"trxDate\":\"12152026\"," +
                    "\"trxTime\":\"101500\",\"trxMethod\":\"C\",\"languageCode\":\"E\"}";
            });
            using (var p = new ProcessorHost("ca.renvolia.paymentprocessors.CT.PAX.exe", pp => pp + "|localhost:" + gatewayPort + "||||FALSE|FALSE|||1||FALSE|FALSE|3|apiAuthKey=K123|companyId=42|merchantId=M777", true))
            {
                // The nine-digit cashier number 123456789 must reach the gateway as
                // OperatorID=12345678.
                string r = p.Send(Req("00", 1250, "1401").Replace("<CashierNumber>7<", "<CashierNumber>123456789<"));
                Assert.Equal("0", Tag(r, "ResponseCode"));
                Assert.Equal("1250", Tag(r, "ProcessAmt"));
                // payload is set on the gateway thread before the reply is written, so it is
                // already filled when Send returns.
                Assert.Contains("OperatorID=12345678", payload);
            }
        }

        /// <summary>TEST PEER, not product code: an HTTPS gateway (the stand-in's certificate) for one request; it hands
        /// the form body to <paramref name="answer"/> and sends back the JSON that it returns.</summary>
        static int OneRequestGateway(Func<string, string> answer)
        {
            // The listener starts before the thread does, so a connection that arrives before
            // AcceptTcpClient runs waits in the backlog instead of being refused.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            new Thread(() =>
            {
                try
                {
                    using (var client = listener.AcceptTcpClient())
                    using (var ssl = new SslStream(client.GetStream()))
                    {
                        // No client certificate is requested, and only TLS 1.2 is accepted.
                        ssl.AuthenticateAsServer(StandInCertificate(), false, SslProtocols.Tls12, false);
                        var reader = new StreamReader(ssl, Encoding.ASCII);
                        int length = 0;
                        bool expectContinue = false;
                        // Reads header lines up to the blank line that ends them; a null from a
                        // closed stream also stops the loop.
                        for (string line; !string.IsNullOrEmpty(line = reader.ReadLine());)
                        {
                            // "Content-Length:" is fifteen characters, so Substring(15) leaves the
                            // number with a leading space that Trim removes. Without this header
                            // the length stays 0 and an empty body is passed on.
                            if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase)) length = int.Parse(line.Substring(15).Trim());
                            expectContinue |= line.IndexOf("100-continue", StringComparison.OrdinalIgnoreCase) >= 0;
                        }
                        // A client that sent Expect: 100-continue may hold back its body until it
                        // sees this interim status, so the status is written before the body is
                        // read.
                        if (expectContinue) Write(ssl, "HTTP/1.1 100 Continue\r\n\r\n");
                        var body = new char[length];
                        // The loop is needed because one Read may return fewer characters than
                        // asked. It stops at the declared length or at end of stream, and any
                        // slots left unread stay '\0'.
                        for (int got = 0, n; got < length && (n = reader.Read(body, got, length - got)) > 0; got += n) { }
                        string json = answer(new string(body));
                        // json.Length counts characters, which equals the byte count because Write
                        // encodes as ASCII.
                        Write(ssl, "HTTP/1.1 200 OK\r\nContent-Type: application/json\r\nContent-Length: " + json.Length + "\r\nConnection: close\r\n\r\n" + json);
                    }
                }
                catch (IOException) { }
                finally { listener.Stop(); }
            }) { IsBackground = true }.Start();
            // Returns as soon as the thread starts. The gateway serves one connection and then
            // stops its listener in finally.
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        static void Write(Stream stream, string text)
        {
            byte[] data = Encoding.ASCII.GetBytes(text);
            stream.Write(data, 0, data.Length);
            // Flushing after each write pushes the interim 100 Continue out of the TLS stream
            // before the body is awaited.
            stream.Flush();
        }

        [Fact]
        public void GatewayThatDoesNotAnswer_TimesOutAsProcessingError()
        {
            // This listener is started but never accepts, so the processor can connect but never
            // gets an answer.
            var silent = new TcpListener(IPAddress.Loopback, 0);
            silent.Start();
            int port = ((IPEndPoint)silent.LocalEndpoint).Port;
            try
            {
                using (var p = new ProcessorHost("ca.renvolia.paymentprocessors.CT.PAX.exe", pp => pp + "|localhost:" + port + "||||FALSE|FALSE|||1||FALSE|FALSE|3|apiAuthKey=K", true))
                {
                    var started = DateTime.Now;
                    // TransTO is 1500 ms here. The 15-second bound checks that the processor gives
                    // up close to its own timeout.
                    string r = p.Send(Req("00", 1250, "1301", "", 1500));
                    Assert.Equal("Processing Error", Tag(r, "Verbiage"));
                    // A timed-out request comes back with an empty ResponseCode and "Processing
                    // Error" as its Verbiage.
                    Assert.Equal("", Tag(r, "ResponseCode"));
                    Assert.True(DateTime.Now - started < TimeSpan.FromSeconds(15));
                }
            }
            finally { silent.Stop(); }
        }
    }
}
