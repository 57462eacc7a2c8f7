/*
 * Runs each converter type as the real program and checks both of its sides. One side is the
 * <TRANS> request that reaches ServicePeer, read with the Tag helper. The other is the reply in
 * the POS's own format. xUnit creates a new class instance, and so a fresh peer, for every test;
 * the peer is disposed afterwards. Each test sets the peer's Reply before starting a ConverterHost
 * pointed at the peer's port, sends native messages, and compares the reply. Frame builders
 * reproduce the checksummed formats that some converters use.
 */
using System;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Xunit;

namespace BelriRen.Tests
{
    /// <summary>
    /// Each converter as BelriRen.exe runs it: a native POS message on its port, the &lt;TRANS&gt;
    /// request that reaches the service (a test peer), and the service's reply in the POS's format.
    /// One class, so the programs run one after the other (BelriRen allows a single instance).
    /// </summary>
    public class ConverterTests : IDisposable
    {
        const char STX = '\u0002', ETX = '\u0003', FS = '\u001C';
        readonly ServicePeer service = new ServicePeer();

        public void Dispose()
        {
            service.Dispose();
        }

        /// <summary>
        /// Returns the text of the first occurrence of the tag, or null when it is missing or the
        /// input is null. The tag must appear without attributes.
        /// </summary>
        static string Tag(string xml, string tag)
        {
            Match m = Regex.Match(xml ?? string.Empty, "<" + tag + ">(.*?)</" + tag + ">");
            return m.Success ? m.Groups[1].Value : null;
        }

        [Fact]
        public void Precidia_sale_reaches_the_service_and_its_refusal_comes_back_as_PLResponse()
        {
            using (ConverterHost belriren = new ConverterHost("precidia", service.Port))
            {
                // Sale 12.34 with ClientMAC 00010002: the asserts below expect the amount in
                // cents, 1234, and the MAC split into location 0001 and register 0002.
                string reply = belriren.Send("<Request><Command>CCSALE</Command><Amount>12.34</Amount><Id>101</Id><ClientId>5</ClientId><ClientMAC>00010002</ClientMAC></Request>");
                // ErrorCode 2 and ResultText come from TransRespCode and TransRespMsg in the
                // default refusal.
                Assert.Equal("<?xml version=\"1.0\" standalone=\"yes\"?><PLResponse><ErrorCode>2</ErrorCode><ResultText>Request not supported</ResultText></PLResponse>", reply);
                string trans = service.LastRequest;
                Assert.Equal("00", Tag(trans, "ACTION_TYPE"));
                Assert.Equal("1234", Tag(trans, "AMOUNT"));
                Assert.Equal("0001", Tag(trans, "LOCATION"));
                Assert.Equal("0002", Tag(trans, "REGISTER"));
                Assert.Equal("127.0.0.1", Tag(trans, "IP_ADDRESS"));

                // void by record number; an unknown command is answered without the service
                belriren.Send("<Request><Command>CCVOID</Command><Amount>12.34</Amount><RecNum>77</RecNum></Request>");
                Assert.Equal("30", Tag(service.LastRequest, "ACTION_TYPE"));
                Assert.Equal("77", Tag(service.LastRequest, "TRANS_ID_TO_VOID"));
                // The unknown command gets a local error. The request count stays at 2, the sale
                // and the void.
                Assert.StartsWith("<ErrorCode>-1</ErrorCode><ResultText>Unreconized command code", belriren.Send("<Request><Command>CCBOGUS</Command></Request>"));
                Assert.Equal(2, service.Requests.Count);
            }
        }

        [Fact]
        public void Precidia_amounts_keep_their_dot_on_a_French_Canadian_system()
        {
            // Set before the host starts: an approval whose ProcessedAmount is 1234 cents.
            service.Reply = "<PAYLinqTransId>556</PAYLinqTransId><TransRespCode>0</TransRespCode><TransRespMsg>APPROVED</TransRespMsg><ProviderTransID>AUTH43</ProviderTransID>"
                + "<CardNo>************1111</CardNo><CardCode>VISA</CardCode><ProcessedAmount>1234</ProcessedAmount><CustomerReceipt>MERCI</CustomerReceipt><MerchantReceipt>MARCHAND</MerchantReceipt>";
            // Under fr_CA the decimal separator is a comma. The asserts require 12.34 still to
            // become 1234 going out and 1234 to come back as 12.34.
            using (ConverterHost belriren = new ConverterHost("precidia", service.Port, locale: "fr_CA.UTF-8"))
            {
                string reply = belriren.Send("<Request><Command>CCSALE</Command><Amount>12.34</Amount><Id>102</Id><ClientId>5</ClientId><ClientMAC>00010002</ClientMAC></Request>");
                Assert.Equal("1234", Tag(service.LastRequest, "AMOUNT"));
                Assert.Equal("12.34", Tag(reply, "AuthAmt"));
            }
        }

        [Fact]
        public void Precidia_approval_carries_authorization_amount_and_numbered_receipt_lines()
        {
            service.Reply = "<PAYLinqTransId>555</PAYLinqTransId><TransRespCode>0</TransRespCode><TransRespMsg>APPROVED</TransRespMsg><ProviderTransID>AUTH42</ProviderTransID>"
                + "<CardNo>************1111</CardNo><CardCode>VISA</CardCode><ProcessedAmount>500</ProcessedAmount><CustomerReceipt>THANK YOU</CustomerReceipt><MerchantReceipt>MERCHANT COPY</MerchantReceipt>";
            using (ConverterHost belriren = new ConverterHost("precidia", service.Port))
            {
                // A refund becomes ACTION_TYPE 10. ProcessedAmount 500 comes back as AuthAmt "5"
                // with no decimals, PAYLinqTransId 555 as RecNum, and the customer receipt in the
                // numbered line Receipt3.
                string reply = belriren.Send("<Request><Command>CCREFUND</Command><Amount>5.00</Amount><Id>102</Id></Request>");
                Assert.Equal("10", Tag(service.LastRequest, "ACTION_TYPE"));
                Assert.Equal("APPROVED", Tag(reply, "Result"));
                Assert.Equal("AUTH42", Tag(reply, "Authorization"));
                Assert.Equal("5", Tag(reply, "AuthAmt"));
                Assert.Equal("555", Tag(reply, "RecNum"));
                Assert.Equal("THANK YOU", Tag(reply, "Receipt3"));
            }
        }

        [Fact]
        public void The_timeout_reply_is_given_when_the_service_cannot_be_reached()
        {
            // Disposing the peer first leaves its port closed. The converter then cannot reach the
            // service and must answer with its own "Time out" reply.
            int closedPort = service.Port;
            service.Dispose();
            using (ConverterHost belriren = new ConverterHost("precidia", closedPort))
            {
                Assert.Equal("<?xml version=\"1.0\" standalone=\"yes\"?><PLResponse><ErrorCode>-1</ErrorCode><ResultText>Time out</ResultText></PLResponse>",
                    belriren.Send("<Request><Command>CCSALE</Command><Amount>1.00</Amount><Id>1</Id></Request>"));
            }
        }

        [Fact]
        public void Secure_mode_uses_the_embedded_certificate()
        {
            // SSLMode Tls12 makes the converter speak TLS on its port. The callback accepts any
            // certificate, so the test only checks the subject presented.
            using (ConverterHost belriren = new ConverterHost("precidia", service.Port, "<SSLMode>Tls12</SSLMode>"))
            using (TcpClient client = belriren.Connect())
            using (SslStream ssl = new SslStream(client.GetStream(), false, (s, c, ch, e) => true))
            {
                ssl.AuthenticateAsClient("BelriRen");
                Assert.Equal("CN=BelriRen", ssl.RemoteCertificate.Subject);
                byte[] request = Encoding.ASCII.GetBytes("<Request><Command>CCSALE</Command><Amount>2.00</Amount><Id>3</Id></Request>");
                ssl.Write(request, 0, request.Length);
                byte[] buffer = new byte[4096];
                string reply = Encoding.ASCII.GetString(buffer, 0, ssl.Read(buffer, 0, buffer.Length));
                Assert.Equal("2", Tag(reply, "ErrorCode"));
                // 2.00 goes out as 200 cents, and ErrorCode 2 is the refusal passed through.
                Assert.Equal("200", Tag(service.LastRequest, "AMOUNT"));
            }
        }

        /// <summary>0x00, the payload length, the payload and the sum of all bytes before it.</summary>
        static string SharpFrame(string payload)
        {
            // Byte arithmetic wraps, so the checksum is the sum modulo 256 of the 0x00 byte, the
            // length char and the payload. For payload "AB": 0 + 2 + 65 + 66 = 133, appended as
            // char 133. The length fits one char only up to 255 for Latin-1 sending.
            string framed = "\0" + (char)payload.Length + payload;
            byte sum = 0;
            foreach (char c in framed) sum += (byte)c;
            return framed + (char)sum;
        }

        [Fact]
        public void Sharp_sale_is_refused_in_its_checksummed_frame_and_housekeeping_is_answered_locally()
        {
            using (ConverterHost belriren = new ConverterHost("sharp", service.Port))
            {
                // In this space-separated message the seventh field after UM4 (12.50) is the
                // amount and the ninth (1001) is the transaction id, as the asserts below show.
                string reply = belriren.Send("POS000001UM4 a b c d e f 12.50 h 1001");
                // The refusal text comes back inside SharpFrame, so the length char and checksum
                // must match exactly.
                Assert.Equal(SharpFrame("\u000B\0\u000C\0\r\n211 Request not supported" + Environment.NewLine), reply);
                Assert.Equal("00", Tag(service.LastRequest, "ACTION_TYPE"));
                Assert.Equal("1250", Tag(service.LastRequest, "AMOUNT"));
                Assert.Equal("1001", Tag(service.LastRequest, "REQ_TRANS_ID"));

                // UF1 is answered locally with the terminal id and OK. UM7 gets a local
                // "Unrecognized action type" frame. Only the sale reached the peer.
                Assert.Equal("POS000001" + Environment.NewLine + "OK" + Environment.NewLine, belriren.Send("POS000001UF1"));
                Assert.Equal(SharpFrame("\u000B\0\u000C\0\r\n210 Unrecognized action type " + Environment.NewLine), belriren.Send("POS000001UM7 a b c d e f 3.00 h 1003"));
                Assert.Single(service.Requests);
            }
        }

        [Fact]
        public void Sharp_starts_from_a_settings_file_that_is_not_well_formed_XML()
        {
            // The unescaped '&' makes Renvolia.ini invalid XML. The converter must still start and
            // answer UF1.
            using (ConverterHost belriren = new ConverterHost("sharp", service.Port, "<CertPwd>Fish&Chips1</CertPwd>"))
            {
                Assert.Equal("POS000001" + Environment.NewLine + "OK" + Environment.NewLine, belriren.Send("POS000001UF1"));
            }
        }

        [Fact]
        public void POSiTouch_sale_sends_location_register_and_tax_and_its_refusal_comes_back_declined()
        {
            using (ConverterHost belriren = new ConverterHost("positouch", service.Port))
            {
                // Amount 12.50 goes out as 1250, register 0007 as REGISTER, and tax 1.00 as
                // TAXAMOUNT 100. LOCATION 1 comes from the ini.
                string reply = belriren.Send("123UM4 1 2 3 4 4111111111111111 6 12.50 8 1001 10 0007 12 13 14 15 16 17 18 1.00");
                Assert.Equal("216 1001 DECLINED Request not supported" + Environment.NewLine, reply);
                string trans = service.LastRequest;
                Assert.Equal("1250", Tag(trans, "AMOUNT"));
                Assert.Equal("1", Tag(trans, "LOCATION"));
                Assert.Equal("0007", Tag(trans, "REGISTER"));
                Assert.Equal("100", Tag(trans, "TAXAMOUNT"));

                // an ACK on the connection is skipped and the next request on it is still read
                using (TcpClient client = belriren.Connect())
                {
                    // A lone ACK byte comes first on the same connection. The pause lets the
                    // converter take it before the request arrives, and the request must still be
                    // answered with id 1002.
                    client.Client.Send(new byte[] { 0x06 });
                    System.Threading.Thread.Sleep(300);
                    Assert.Equal("216 1002 DECLINED Request not supported" + Environment.NewLine,
                        belriren.Send("123UM4 1 2 3 4 4111111111111111 6 3.00 8 1002 10 0007 12 13 14 15 16 17 18 0.00", client));
                }
            }
        }

        [Fact]
        public void POSiTouch_request_without_the_tax_field_is_answered_as_incomplete()
        {
            using (ConverterHost belriren = new ConverterHost("positouch", service.Port))
            {
                // Missing the tax field, the request is refused with its id 1001. Missing the id
                // as well, it gets 206 with no id. Neither reaches the peer.
                Assert.Equal("216 1001 Incomplete data " + Environment.NewLine, belriren.Send("123UM4 1 2 3 4 4111111111111111 6 12.50 8 1001 10 0007"));
                Assert.Equal("206 Incomplete data " + Environment.NewLine, belriren.Send("123UM4 1 2 3 4 4111111111111111 6 12.50"));
                Assert.Empty(service.Requests);
            }
        }

        [Fact]
        public void A_print_request_before_any_reply_prints_an_empty_receipt()
        {
            // blank and end are the two payloads expected with no earlier reply. The same strings
            // are reused framed for one converter and bare for the other.
            string blank = "\u0084\0\u000C\0\r\n0 1  " + Environment.NewLine, end = "\u0084\0\u000C\0\r\nEOB\r\n";
            using (ConverterHost belriren = new ConverterHost("sharp", service.Port))
            {
                Assert.Equal(SharpFrame(blank) + SharpFrame(end), belriren.Send("POS000001UP97 1 24"));
                // The second print request differs only in its first field. The expected frames
                // differ only in their first payload char, and everything else is unchanged.
                Assert.Equal(SharpFrame("\u0001" + blank.Substring(1)) + SharpFrame("\u0001" + end.Substring(1)), belriren.Send("POS000001UP97 2 24"));
            }
            using (ConverterHost belriren = new ConverterHost("positouch", service.Port))
            {
                Assert.Equal(blank + end, belriren.Send("123UP97 1 24"));
            }
        }

        [Fact]
        public void Ingenico_sale_is_refused_in_its_field_format_and_a_resend_repeats_it_without_the_service()
        {
            using (ConverterHost belriren = new ConverterHost("ingenico", service.Port))
            {
                // Each field is a three-digit tag followed by its value. Per the asserts, 001
                // carries the amount (1250), 003 the cashier (CASH1) and 099 the tax (0100).
                string reply = belriren.Send(STX + "0" + FS + "0011250" + FS + "003CASH1" + FS + "0990100" + ETX);
                string[] fields = reply.Split(FS);
                Assert.Equal("100", fields[0]);
                Assert.Equal("10000", fields[1]);
                Assert.Equal("10110", fields[2]);
                Assert.Contains("4012", fields);
                Assert.Contains("402INCOMPLETE", fields);
                string trans = service.LastRequest;
                Assert.Equal("1250", Tag(trans, "AMOUNT"));
                Assert.Equal("CASH1", Tag(trans, "CASHIER"));
                Assert.Equal("0100", Tag(trans, "TAXAMOUNT"));

                // The short resend message must return the identical reply while the peer still
                // holds a single request.
                Assert.Equal(reply, belriren.Send("990"));
                Assert.Single(service.Requests);
            }
        }

        [Fact]
        public void Ingenico_serial_bridge_waits_before_reopening_a_port_that_cannot_be_opened()
        {
            // The converter logs under the test's base folder, one file per local date.
            string log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "DEBUG_" + DateTime.Now.ToString("yyyy-MM-dd") + ".log");
            // Counts the "Start Comm port listener" lines so that only starts during this run are
            // measured (after minus before).
            Func<int> starts = () => File.Exists(log) ? Regex.Matches(File.ReadAllText(log), "Start Comm port listener").Count : 0;
            int before = starts();
            // Port 99 cannot be opened. Over about 3 s, between 1 and 5 starts shows the bridge
            // pausing between attempts instead of retrying in a tight loop.
            using (ConverterHost belriren = new ConverterHost("ingenico", service.Port, "<CommPort>99</CommPort>"))
            {
                System.Threading.Thread.Sleep(3000);
            }
            Assert.InRange(starts() - before, 1, 5);
        }

        [Fact]
        public void Fendazo_refund_is_refused_in_its_field_format()
        {
            using (ConverterHost belriren = new ConverterHost("fendazo", service.Port))
            {
                // Type 3 becomes ACTION_TYPE 10 and field 001300 becomes AMOUNT 300.
                string reply = belriren.Send(STX + "3" + FS + "001300" + FS + "003CASH2" + ETX);
                Assert.StartsWith("100" + FS + "10003" + FS + "10110" + FS, reply);
                Assert.EndsWith(FS + "4012" + FS + "402INCOMPLETE" + FS + "601T123456" + FS + "6000", reply);
                Assert.Equal("10", Tag(service.LastRequest, "ACTION_TYPE"));
                Assert.Equal("300", Tag(service.LastRequest, "AMOUNT"));

                // a resend ("91") repeats the last reply without the service; a request without STX/ETX keeps its type
                Assert.Equal(reply, belriren.Send("91"));
                Assert.Single(service.Requests);
                // Without STX and ETX, the leading "3" still selects the refund type. Amount 400
                // confirms the new request went out.
                belriren.Send("3" + FS + "001400" + FS + "003CASH2");
                Assert.Equal("10", Tag(service.LastRequest, "ACTION_TYPE"));
                Assert.Equal("400", Tag(service.LastRequest, "AMOUNT"));
            }
        }

        static string TenderRetailRequest(string type, string amount, string check)
        {
            // A fixed-width record: type (2), "1", 40 spaces, "1230", amount right-aligned in 10,
            // check left-aligned in 12 and "ECR1" in 12. That makes 81 chars, padded to 204, then
            // the cashier in 16 for 220, then padded to 224. "12.50" becomes "     12.50".
            string s = type + "1" + "".PadRight(40) + "1230" + amount.PadLeft(10) + check.PadRight(12) + "ECR1".PadRight(12);
            return (s.PadRight(204) + "CASHIER7".PadRight(16)).PadRight(224);
        }

        [Fact]
        public void TenderRetail_acknowledges_then_answers_the_refusal_as_not_completed()
        {
            using (ConverterHost belriren = new ConverterHost("tender retail", service.Port))
            using (TcpClient client = belriren.Connect())
            {
                // On connect the converter first sends an ACK followed by "Wait, request sent", 19
                // bytes in all, which must be read before the request.
                Assert.Equal("\u0006Wait, request sent", ConverterHost.Read(client, 19));
                // The same connection is used, so the reply is read after the greeting.
                string reply = belriren.Send(TenderRetailRequest("00", "12.50", "1001"), client);
                Assert.StartsWith(STX + "ANS" + STX + " F ", reply);
                Assert.Contains("RES:0[48]", reply);
                Assert.Contains("\r\nDSP:NOT COMPLETED\r\n", reply);
                Assert.Contains("\r\nISO:0 [48]\r\n", reply);
                Assert.EndsWith(ETX.ToString(), reply);
                string trans = service.LastRequest;
                Assert.Equal("00", Tag(trans, "ACTION_TYPE"));
                Assert.Equal("1250", Tag(trans, "AMOUNT"));
                Assert.Equal("1001", Tag(trans, "REQ_TRANS_ID"));
                // The cashier at offset 204 and the check number as REQ_TRANS_ID confirm the fixed
                // offsets in TenderRetailRequest.
                Assert.Equal("CASHIER7", Tag(trans, "CASHIER"));
            }
        }

        [Fact]
        public void FileDrop_forwards_the_request_returns_the_reply_and_drops_it_in_its_folder()
        {
            string drop = Path.Combine(Path.GetTempPath(), "belriren-drop-" + Guid.NewGuid().ToString("N"));
            try
            {
                using (ConverterHost belriren = new ConverterHost("filedrop", service.Port, "<FileDropPath>" + drop + "</FileDropPath>"))
                {
                    // A raw TRANS message is forwarded with the caller's IP_ADDRESS added. The
                    // reply is also written to the drop folder under the REQ_TRANS_ID, here
                    // 2001.xml.
                    string reply = belriren.Send("<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>00</ACTION_TYPE><REQ_TRANS_ID>2001</REQ_TRANS_ID><AMOUNT>1250</AMOUNT></TRANS>");
                    Assert.Equal("2", Tag(reply, "TransRespCode"));
                    Assert.Equal("127.0.0.1", Tag(service.LastRequest, "IP_ADDRESS"));
                    Assert.Equal(reply, File.ReadAllText(Path.Combine(drop, "2001.xml")));

                    // Text that is not a request gets TransRespCode 1 locally without reaching the
                    // peer.
                    Assert.Equal("1", Tag(belriren.Send("not a request"), "TransRespCode"));
                    Assert.Single(service.Requests);
                }
            }
            finally
            {
                if (Directory.Exists(drop)) Directory.Delete(drop, true);
            }
        }

        static string PaxFrame(string body)
        {
            string framed = STX + body + ETX;
            byte lrc = 0;
            // The LRC is the XOR of every byte after STX, ETX included. For body "A": 0x41 ^ 0x03
            // = 0x42, appended as 'B'.
            for (int i = 1; i < framed.Length; i++) lrc ^= (byte)framed[i];
            return framed + (char)lrc;
        }

        [Fact]
        public void PAX_acknowledges_the_connection_and_answers_the_refusal_as_unsupported()
        {
            using (ConverterHost belriren = new ConverterHost("pax", service.Port))
            using (TcpClient client = belriren.Connect())
            {
                // The converter sends a single ACK as soon as the connection opens.
                Assert.Equal("\u0006", ConverterHost.Read(client, 1));
                // Fields: command T00, version 1.28, 01, amount 1250, an empty field, and
                // transaction id 3001.
                string reply = belriren.Send(PaxFrame("T00" + FS + "1.28" + FS + "01" + FS + "1250" + FS + FS + "3001"), client);
                // Substring(1, Length - 3) strips STX at the front and ETX plus LRC at the end.
                // Rebuilding the frame from that body checks the reply's LRC.
                Assert.Equal(PaxFrame(reply.Substring(1, reply.Length - 3)), reply);
                string[] fields = reply.Substring(1, reply.Length - 3).Split(FS);
                Assert.Equal(new[] { "0", "T01", "1.28", "100004", "Request not supported" }, new[] { fields[0], fields[1], fields[2], fields[3], fields[4] });
                // Field 6 echoes the request's 01, while field 3 carries the code given for the
                // refusal.
                Assert.Equal("01", fields[6]);
                Assert.Equal("1250", Tag(service.LastRequest, "AMOUNT"));
                Assert.Equal("3001", Tag(service.LastRequest, "REQ_TRANS_ID"));
            }
        }
    }
}
