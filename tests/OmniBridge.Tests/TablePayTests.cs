/*
 * Plays the terminal side of TablePay against the processors that OmniFixture starts. Two tests
 * open TLS connections to the LOCAL processor's passthrough port and exchange length-prefixed
 * frames. The third joins the PATHWAY relay over a WebSocket as terminal PW1 and sends a JSON
 * request addressed to the CLOUD processor. Each test checks the reply and also
 * LastServiceRequest, the XML that the fixture's TablePay service last received.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using WebSocket4Net;
using Xunit;

namespace OmniBridge.Tests
{
    /// <summary>TablePay: the TLS passthrough for LOCAL terminals and requests arriving over PATHWAY, both relayed to the service.</summary>
    [Collection("omni")]
    public class TablePayTests
    {
        readonly OmniFixture _f;
        public TablePayTests(OmniFixture f) { _f = f; }

        /// <summary>
        /// Accepts whatever certificate the processor presents and offers only TLS 1.2, with no
        /// client certificate and no revocation check. Reads time out after 20 seconds, so a
        /// missing reply fails the test.
        /// </summary>
        SslStream ConnectAsTerminal(TcpClient tcp)
        {
            tcp.Connect("127.0.0.1", _f.PassthroughPort);
            var ssl = new SslStream(tcp.GetStream(), false, (s, c, ch, e) => true);
            ssl.AuthenticateAsClient("RenvoliaService", null, SslProtocols.Tls12, false);
            ssl.ReadTimeout = 20000;
            return ssl;
        }

        /// <summary>
        /// Loops because one Read may return fewer bytes than asked. A Read of 0 means the peer
        /// closed, and the exception reports how many bytes were read so far.
        /// </summary>
        static byte[] Read(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) <= 0) throw new IOException("closed after " + read + " bytes");
            return buffer;
        }

        [Fact]
        public void Passthrough_RelaysTheTerminalsRequestToTheServiceAndBack()
        {
            const string request = "<TablePayRequest><SourceInterface>6</SourceInterface><Table>12</Table><RequestType>20</RequestType></TablePayRequest>";
            using (var tcp = new TcpClient())
            using (var ssl = ConnectAsTerminal(tcp))
            {
                // The frame is the request's length as six zero-padded digits followed by the
                // request. The XML is ASCII, so its character count equals its byte count.
                var data = Encoding.UTF8.GetBytes(request.Length.ToString("D6") + request);
                ssl.Write(data, 0, data.Length);
                // The reply is an 0x06 byte, then a six-digit length, then that many bytes of
                // response. The test then answers with its own 0x06.
                Assert.Equal(0x06, Read(ssl, 1)[0]);
                int length = int.Parse(Encoding.ASCII.GetString(Read(ssl, 6)));
                string response = Encoding.UTF8.GetString(Read(ssl, length));
                ssl.WriteByte(0x06);
                Assert.Equal(request, _f.LastServiceRequest);
                Assert.Contains("<ResponseCode>0</ResponseCode><ResponseText>table 12 request 20</ResponseText></TablePayResponse>", response);
            }
        }

        [Fact]
        public void Passthrough_NegativeLength_IsDroppedWithoutAck()
        {
            // Cleared first because the fixture is shared, so a null afterwards shows this request
            // never reached the service.
            _f.LastServiceRequest = null;
            using (var tcp = new TcpClient())
            using (var ssl = ConnectAsTerminal(tcp))
            {
                var data = Encoding.UTF8.GetBytes("-00005<TablePayRequest/>");
                ssl.Write(data, 0, data.Length);
                // A Read of 0 means the processor closed the connection without sending the 0x06.
                Assert.Equal(0, ssl.Read(new byte[1], 0, 1));
                Assert.Null(_f.LastServiceRequest);
            }
        }

        [Fact]
        public void Pathway_TablePayRequestFromATerminal_IsAnsweredThroughTheService()
        {
            var headers = new List<KeyValuePair<string, string>> { new KeyValuePair<string, string>("X-RENVOLIA-IDENT-TERMINAL", "PW1") };
            var messages = new BlockingCollection<string>();
            using (var opened = new ManualResetEventSlim())
            using (var ws = new WebSocket("wss://socket-service.example", "", null, headers))
            {
                ws.Security.AllowUnstrustedCertificate = true;
                ws.Opened += (s, e) => opened.Set();
                ws.MessageReceived += (s, e) => messages.Add(e.Message);
                ws.Open();
                Assert.True(opened.Wait(10000));
                // The clientId, location and register in the pathway block match the CLOUD
                // processor's configuration, C1/L1/R1. The reply must carry back the same id, 77.
                ws.Send("{\"pathway\":{\"id\":77,\"service\":\"tablepay\",\"clientId\":\"C1\",\"location\":\"L1\",\"register\":\"R1\"}," +
                        "\"data\":{\"Table\":\"31\",\"RequestType\":90,\"PathwayId\":\"PW1\"}}");
                string reply;
                Assert.True(messages.TryTake(out reply, 20000));
                var json = JObject.Parse(reply);
                Assert.Equal(77, (long)json["pathway"]["id"]);
                Assert.Equal("table 31 request 90", (string)json["data"]["responseText"]);
                // The reply gives the service's text as responseText and has no Xml field.
                Assert.Null(json["data"]["Xml"]);
                Assert.Contains("<Table>31</Table>", _f.LastServiceRequest);
                // The processor adds the request's PathwayId to the XML it sends to the service,
                // as a PathwayID element.
                Assert.Contains("<PathwayID>PW1</PathwayID>", _f.LastServiceRequest);
                ws.Close();
            }
        }
    }
}
