/*
 * Checks semi-integrated card requests that go to the processor and are answered by a terminal
 * over plain TCP, with tips prompted. UnioFixture picks a port pair with FreeUnioPort, starts one
 * ProcessorHost and one terminal on it for the whole class, and builds each request's XML in Send.
 * The tests read fields of each reply with Tag.
 */
using System;
using Xunit;
using static CloverProcessor.Tests.ProcessorHost;

namespace CloverProcessor.Tests
{
    /// <summary>Processor 001 with UNIO enabled and tips prompted: card requests go to the UNIO terminal stand-in (plain TCP).</summary>
    public sealed class UnioFixture : IDisposable
    {
        /// <summary>
        /// Picked before the processor starts, so the processor's settings and the terminal agree
        /// on the port.
        /// </summary>
        public readonly int UnioPort = FreeUnioPort();
        public readonly ProcessorHost Processor;
        public readonly UnioTerminal.Terminal Terminal;

        public UnioFixture()
        {
            // Table-pay is off here, tips are prompted and SSL for terminals is off; the table-pay
            // port is still UnioPort, and the host port is 1.
            Processor = new ProcessorHost(port => port + "||||||FALSE|||1||TRUE|FALSE|3|unioenabled=True|PromptForTip=True|enabletablepay=False" +
                "|tablepayport=" + UnioPort + "|useSSLForTerminals=False|tablepayhostip=127.0.0.1|tablepayhostport=1");
            Terminal = new UnioTerminal.Terminal(0, "127.0.0.1", UnioPort, false);
        }

        /// <summary>A free port P whose P + 10 is free too (the processor's UNIO listeners).</summary>
        public static int FreeUnioPort()
        {
            // Retries until both ports fit: p below 65000 keeps p + 10 inside the port range (at
            // most 65009), and p + 10 must accept a listener on all interfaces.
            while (true)
            {
                int p = FreePort();
                if (p < 65000)
                {
                    // The listener is stopped at once, because only the ability to bind is being
                    // tested.
                    try { var l = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, p + 10); l.Start(); l.Stop(); return p; }
                    catch (System.Net.Sockets.SocketException) { }
                }
            }
        }

        public string Send(string action, long amount, string extra = "")
        {
            // Each request gets a MessageIdentifier of U plus the first six hex digits of a new
            // GUID. The amount is sent as given, e.g. 1250, and the extra XML goes inside ReqInfo
            // just before it closes.
            return Processor.Send("<ReqInfo><MessageIdentifier>U" + Guid.NewGuid().ToString("N").Substring(0, 6) + "</MessageIdentifier><Amount>" + amount +
                "</Amount><Action>" + action + "</Action><TransTO>20000</TransTO><CompType>127.0.0.1</CompType><SerialPort>" + Terminal.Port +
                "</SerialPort><Country>CAN</Country>" + extra + "</ReqInfo>");
        }

        public void Dispose() { Processor.Dispose(); Terminal.Dispose(); }
    }

    public class UnioSemiIntegratedTests : IClassFixture<UnioFixture>
    {
        readonly UnioFixture _f;
        public UnioSemiIntegratedTests(UnioFixture f) { _f = f; }

        [Fact]
        public void SaleWithTipsRunsAsAuth_ThenTipAdjust()
        {
            string auth = _f.Send("00", 1250);
            Assert.Equal("0", Tag(auth, "ResponseCode"));
            Assert.Equal("Complete", Tag(auth, "Verbiage"));
            Assert.Equal("1250", Tag(auth, "ProcessAmt"));
            Assert.Equal("VISA", Tag(auth, "CardCode"));
            Assert.Equal("C", Tag(auth, "CardEntryMode"));
            // Action 05 with a 200 tip refers back to the auth by its Trace and InvoiceNo. The
            // expected ProcessAmt of 1450 is the 1250 auth plus the 200 tip.
            string adjust = _f.Send("05", 0, "<TipAmount>200</TipAmount><VoidOrigTraceNumber>" + Tag(auth, "Trace") +
                "</VoidOrigTraceNumber><VoidOrigInvoiceNo>" + Tag(auth, "InvoiceNo") + "</VoidOrigInvoiceNo>");
            Assert.Equal("0", Tag(adjust, "ResponseCode"));
            Assert.Equal("1450", Tag(adjust, "ProcessAmt"));
            Assert.Equal("200", Tag(adjust, "TipAmt"));
        }

        [Fact]
        public void Refund_IsApproved()
        {
            string r = _f.Send("10", 10500);
            Assert.Equal("0", Tag(r, "ResponseCode"));
            Assert.Equal("10500", Tag(r, "ProcessAmt"));
            Assert.Equal("M/C", Tag(r, "CardCode"));
            Assert.Equal("I", Tag(r, "CardEntryMode"));
        }

        [Fact]
        public void Void_OnceOnly()
        {
            string sale = _f.Send("00", 2200);
            // The void names the sale by its reference number, invoice and ProviderTransID.
            // Sending the same void twice is expected to succeed only the first time.
            string extra = "<VoidOrigTrxRefNumber>" + Tag(sale, "TransactionReferenceNumber") + "</VoidOrigTrxRefNumber><VoidOrigInvoiceNo>" +
                Tag(sale, "InvoiceNo") + "</VoidOrigInvoiceNo><VoidOrigAthCode>" + Tag(sale, "ProviderTransID") + "</VoidOrigAthCode>";
            Assert.Equal("0", Tag(_f.Send("30", 0, extra), "ResponseCode"));
            string twice = _f.Send("30", 0, extra);
            Assert.Equal("-1", Tag(twice, "ResponseCode"));
            Assert.Equal("Payment already voided", Tag(twice, "Verbiage"));
        }

        [Fact]
        public void LogListener_WritesWhatLocalAppsSend()
        {
            string line = "unio-log-" + Guid.NewGuid().ToString("N");
            // Writes one unique line to a listener on port 55555 and closes the connection, then
            // waits for the line to appear in the day's log file, named UNIO plus yyyyMMdd.
            using (var client = new System.Net.Sockets.TcpClient("127.0.0.1", 55555))
            {
                byte[] data = System.Text.Encoding.UTF8.GetBytes(line);
                client.GetStream().Write(data, 0, data.Length);
            }
            string file = System.IO.Path.Combine(ProcessorHost.Bin, "UNIO" + DateTime.Today.ToString("yyyyMMdd") + ".log");
            // Up to 100 tries 50 ms apart, about 5 seconds in all, before the final assertion
            // reads the file once more.
            for (int i = 0; i < 100 && !(System.IO.File.Exists(file) && ReadShared(file).Contains(line)); i++)
                System.Threading.Thread.Sleep(50);
            Assert.Contains(line, ReadShared(file));
        }

        static string ReadShared(string file)
        {
            // FileShare.ReadWrite lets the file be opened while another process still holds it
            // open for writing; the content is decoded as UTF-16 (Encoding.Unicode).
            using (var stream = new System.IO.FileStream(file, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
            using (var reader = new System.IO.StreamReader(stream, System.Text.Encoding.Unicode))
                return reader.ReadToEnd();
        }

        [Fact]
        public void DeclineCancelAndUnknownTerminal()
        {
            string declined = _f.Send("00", 3051);
            Assert.Equal("-1", Tag(declined, "ResponseCode"));
            Assert.Equal("DECLINED", Tag(declined, "Verbiage"));
            Assert.Equal("12", Tag(_f.Send("00", 3052), "ResponseCode"));
            // A SerialPort that is not a number (COM1) is expected to fail with -1 and the
            // communication error text.
            string nonNumericPort = _f.Processor.Send("<ReqInfo><Amount>100</Amount><Action>00</Action><CompType>127.0.0.1</CompType><SerialPort>COM1</SerialPort></ReqInfo>");
            Assert.Equal("-1", Tag(nonNumericPort, "ResponseCode"));
            Assert.Equal("An error occured communicating with terminal", Tag(nonNumericPort, "Verbiage"));
        }
    }
}
