/*
 * Drives a processor executable that talks HTTP to a payment terminal. NoireFixture starts
 * NoireTerminal on a free port and one ProcessorHost whose launch line points at it, and xUnit
 * shares both across NoireTests. Each test builds a request with Req, sends it through the
 * processor and reads reply fields with Tag. Tests that need other terminal behaviour start their
 * own listener and put its port in the request, so the shared processor reaches it without a
 * restart.
 */
using System;
using System.Net;
using System.Net.Sockets;
using StandIns;
using Xunit;
using static RestProcessors.Tests.ProcessorHost;

namespace RestProcessors.Tests
{
    /// <summary>Processor 048 (TD Noire) against the HTTP terminal stand-in; the TMS host (launch fields 1 and 2) is the stand-in itself.</summary>
    public sealed class NoireFixture : IDisposable
    {
        public readonly int TerminalPort = FreePort();
        readonly IDisposable _terminal;
        public readonly ProcessorHost Processor;

        public NoireFixture()
        {
            _terminal = NoireTerminal.Start(TerminalPort);
            Processor = new ProcessorHost("TD_Noire.exe", port => port + "|127.0.0.1|" + TerminalPort + "|||FALSE|FALSE|||1||FALSE|FALSE|3");
        }

        public void Dispose() { Processor.Dispose(); _terminal.Dispose(); }
    }

    public class NoireTests : IClassFixture<NoireFixture>
    {
        readonly NoireFixture _f;
        public NoireTests(NoireFixture f) { _f = f; }

        /// <summary>
        /// The port is a parameter rather than the fixture's, so one request can target a different
        /// terminal. custom goes inside CustomParam after the usage key, and MessageIdentifier is
        /// fixed at 4711.
        /// </summary>
        static string Req(string action, int amount, int port, string extra = "", string custom = "", int timeout = 20000)
        {
            return "<ReqInfo><MessageIdentifier>4711</MessageIdentifier><Amount>" + amount + "</Amount><Action>" + action +
                "</Action><TransTO>" + timeout + "</TransTO><CompType>127.0.0.1</CompType><SerialPort>" + port +
                "</SerialPort><CustomParam><TerminalUsageAuthKey>TID01</TerminalUsageAuthKey>" + custom + "</CustomParam>" + extra + "</ReqInfo>";
        }

        string Send(string action, int amount, string extra = "") { return _f.Processor.Send(Req(action, amount, _f.TerminalPort, extra)); }

        [Fact]
        public void Purchase_IsApproved()
        {
            string r = Send("00", 1234);
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("1234", Tag(r, "ProcessAmt"));
            Assert.Equal("VISA", Tag(r, "CardCode"));
            Assert.Equal("I", Tag(r, "CardEntryMode"));
            Assert.Equal("1111", Tag(r, "SequenceNumber"));
            Assert.Matches("^[0-9]{2}/[0-9]{2}/[0-9]{4}$", Tag(r, "TransDate"));
        }

        [Fact]
        public void Refund_IsApproved()
        {
            string r = Send("10", 700);
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("700", Tag(r, "ProcessAmt"));
        }

        [Fact]
        public void Void_FindsThePurchaseByTraceAndLastFour()
        {
            string sale = Send("00", 4200);
            // The void quotes the sale's Trace and SequenceNumber. The second void keeps the same
            // trace but quotes 9999, which matches no record.
            string r = Send("30", 0, "<VoidOrigTraceNumber>" + Tag(sale, "Trace") + "</VoidOrigTraceNumber><VoidOrigSeqNumber>" + Tag(sale, "SequenceNumber") + "</VoidOrigSeqNumber>");
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("4200", Tag(r, "ProcessAmt"));
            r = Send("30", 0, "<VoidOrigTraceNumber>" + Tag(sale, "Trace") + "</VoidOrigTraceNumber><VoidOrigSeqNumber>9999</VoidOrigSeqNumber>");
            Assert.Equal("-1", Tag(r, "ResponseCode"));
            Assert.Equal("Request Rejected – No Matching Record", Tag(r, "Verbiage"));
        }

        [Fact]
        public void Ping_AnswersWhileTheTerminalIsUp()
        {
            Assert.Equal("0", Tag(Send("29", 0), "ResponseCode"));
            // FreePort gives a port that nothing listens on, so the same ping comes back as not
            // responding.
            string down = _f.Processor.Send(Req("29", 0, FreePort()));
            Assert.Equal("-1", Tag(down, "ResponseCode"));
            Assert.Equal("The payment terminal is not responding.", Tag(down, "Verbiage"));
        }

        [Fact]
        public void Initialize_DownloadsFromTheTmsHost()
        {
            Assert.Equal("0", Tag(Send("24", 0), "ResponseCode"));
        }

        [Fact]
        public void Declines_GiveTheirTexts()
        {
            // Amounts 1251 and 1252 draw two different refusals from the terminal. One maps to -1
            // with a decline text; the other maps to 999 with the terminal's text in Verbiage.
            string declined = Send("00", 1251);
            Assert.Equal("-1", Tag(declined, "ResponseCode"));
            Assert.Equal("Transaction Online Declined", Tag(declined, "Verbiage"));
            string referral = Send("00", 1252);
            Assert.Equal("999", Tag(referral, "ResponseCode"));
            Assert.Equal("18005550199", Tag(referral, "Verbiage"));
        }

        [Fact]
        public void BasicAuth_UsesTheLowerCasedUser()
        {
            int port = FreePort();
            // A second terminal that expects basic authentication runs on its own port, only for
            // this block.
            using (NoireTerminal.Start(port, "clerk:secret"))
            {
                // CLERK succeeds against clerk, so the user part is lower-cased before it is sent.
                // The password is compared as given, as the 401 for the wrong one shows.
                Assert.Equal("0", Tag(_f.Processor.Send(Req("00", 1000, port, custom: "<TerminalAuthKey>CLERK:secret</TerminalAuthKey>")), "ResponseCode"));
                string wrong = _f.Processor.Send(Req("00", 1000, port, custom: "<TerminalAuthKey>clerk:wrong</TerminalAuthKey>"));
                Assert.Equal("-1", Tag(wrong, "ResponseCode"));
                Assert.Contains("401", Tag(wrong, "Verbiage"));
                // A setting with no colon is rejected by the processor with its own message.
                string malformed = _f.Processor.Send(Req("00", 1000, port, custom: "<TerminalAuthKey>clerk</TerminalAuthKey>"));
                Assert.Equal("Invalid authentication setting value", Tag(malformed, "Verbiage"));
            }
        }

        [Fact]
        public void Purchase_ApprovedWithoutCardBrand_StaysApproved()
        {
            var http = new HttpListener();
            int port = FreePort();
            http.Prefixes.Add("http://127.0.0.1:" + port + "/");
            http.Start();
            try
            {
                new System.Threading.Thread(() =>
                {
                    // Serves exactly one request, reading the request body to the end before
                    // writing the reply.
                    var c = http.GetContext();
                    new System.IO.StreamReader(c.Request.InputStream).ReadToEnd();
                    // The reply carries a result code, date, time and total but no card fields, so
                    // CardCode must come out as UNKNOWN. ResponseCode 000 becomes 0.
                    byte[] b = System.Text.Encoding.ASCII.GetBytes("<Response Type=\"Purchase\"><ResponseCode>000</ResponseCode><Date>20240315</Date><Time>093015</Time><TotalAmount>1000</TotalAmount></Response>");
                    c.Response.OutputStream.Write(b, 0, b.Length);
                    c.Response.Close();
                }) { IsBackground = true }.Start();
                string r = _f.Processor.Send(Req("00", 1000, port));
                Assert.Equal("0", Tag(r, "ResponseCode"));
                Assert.Equal("UNKNOWN", Tag(r, "CardCode"));
            }
            finally { http.Close(); }
        }

        [Fact]
        public void Refusals_SerialAndTimeout()
        {
            // Only CompType changes, to SERIAL, and the processor refuses that communication type.
            string serial = _f.Processor.Send(Req("00", 1000, _f.TerminalPort).Replace("<CompType>127.0.0.1<", "<CompType>SERIAL<"));
            Assert.Equal("-1", Tag(serial, "ResponseCode"));
            Assert.Equal("Communication type is not support", Tag(serial, "Verbiage"));
            var silent = new TcpListener(IPAddress.Loopback, 0);
            silent.Start();
            try
            {
                // The silent listener takes connections into its backlog but never answers. With
                // TransTO 1000 the processor gives up, and its Verbiage mentions time.
                string r = _f.Processor.Send(Req("00", 1000, ((IPEndPoint)silent.LocalEndpoint).Port, timeout: 1000));
                Assert.Equal("-1", Tag(r, "ResponseCode"));
                Assert.Contains("time", Tag(r, "Verbiage"));
            }
            finally { silent.Stop(); }
        }
    }
}
