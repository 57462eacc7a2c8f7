/*
 * Tests MsgClient against a peer on a loopback port that reads one request, plain or over TLS 1.2,
 * and answers with scripted writes 300 ms apart before holding the connection open. The replies
 * check that framing by STX/ETX, or by start and end indicators, is joined across segments and
 * beyond 1024 bytes. They also check that a reply lacking its end indicator is kept when the
 * timeout passes. The module initializer installs certificate trust once, before any TLS handshake
 * in the process.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using PayLinq.Tests;
using Xunit;

namespace ZenbeVia.Tests
{
    /// <summary>MsgClient's public-SSL request with reply indicators (the service's TablePay POS link), against a localhost TLS peer.</summary>
    public class MsgClientTests
    {
        /// <summary>Before any TLS in this process: a private Mono trust store holding the stand-ins' localhost certificate.</summary>
        [System.Runtime.CompilerServices.ModuleInitializer]
        internal static void TrustLocalhost()
        {
            ProcessorProcess.TrustInThisProcess("localhost.crt");
        }

        [Fact]
        public void ReplyWithoutItsEndIndicatorIsKeptAsReceivedAtTheTimeout()
        {
            const string partial = "<POSResponse><Result>0</Result>";
            var listener = Peer(true, partial);
            try
            {
                var client = new MsgClient("localhost", ((IPEndPoint)listener.LocalEndpoint).Port);
                // The peer keeps the connection open for 3 s, past the 1500 ms timeout, so the
                // read ends by timing out, yet the call still reports success.
                Assert.True(client.SendSecureRequest("<POSRequest/>", Encoding.ASCII, 1500, true, "<POSResponse>", "</POSResponse>"));
                // The partial text is kept whole, start indicator included.
                Assert.Equal(partial, client.TransResponse);
            }
            finally { listener.Stop(); }
        }

        /// <summary>A peer on localhost that reads the request and answers with the given writes, 300 ms apart, then stays open 3 s.</summary>
        static TcpListener Peer(bool tls, params string[] writes)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            new Thread(() =>
            {
                using (var client = listener.AcceptTcpClient())
                {
                    Stream stream = client.GetStream();
                    if (tls)
                    {
                        var ssl = new SslStream(stream, false);
                        // Server side only: no client certificate is requested, only TLS 1.2 is
                        // allowed, and revocation is not checked.
                        ssl.AuthenticateAsServer(new X509Certificate2(Path.Combine(ProcessorProcess.Bin, "localhost.pfx"), "stand-in"), false, SslProtocols.Tls12, false);
                        stream = ssl;
                    }
                    // One read of up to 1024 bytes holds the short requests these tests send.
                    stream.Read(new byte[1024], 0, 1024);
                    foreach (var write in writes)
                    {
                        // write.Length counts bytes only because ASCII gives one byte per
                        // character, so the scripted writes must stay ASCII.
                        stream.Write(Encoding.ASCII.GetBytes(write), 0, write.Length);
                        stream.Flush();
                        // The pause spreads the writes over time, so the client has to keep
                        // reading after the first piece arrives.
                        Thread.Sleep(300);
                    }
                    // The connection stays open afterwards, so the client has to stop on the end
                    // marker or on its timeout, not on the peer closing.
                    Thread.Sleep(3000);
                }
            }) { IsBackground = true }.Start();
            return listener;
        }

        [Fact]
        public void SecureReplyInTwoSegmentsIsReadToItsEnd()
        {
            var listener = Peer(true, "\u0002906\u001C1\u001C0", "\u001C1000042:1\u001C25.00\u0003");
            try
            {
                var client = new MsgClient("localhost", ((IPEndPoint)listener.LocalEndpoint).Port);
                Assert.True(client.SendSecureRequest("906", Encoding.GetEncoding("ISO-8859-1"), 2000, true));
                // STX and ETX are dropped and the two segments are joined, while the 0x1C
                // separators are kept.
                Assert.Equal("906\u001C1\u001C0\u001C1000042:1\u001C25.00", client.TransResponse);
            }
            finally { listener.Stop(); }
        }

        [Fact]
        public void PlainReplyInTwoSegmentsIsReadToItsEnd()
        {
            var listener = Peer(false, "\u0002906\u001C1\u001C0", "\u001C1000042:1\u001C25.00\u0003");
            try
            {
                var client = new MsgClient("localhost", ((IPEndPoint)listener.LocalEndpoint).Port);
                Assert.True(client.SendRequest("906", Encoding.GetEncoding("ISO-8859-1"), 2000));
                Assert.Equal("906\u001C1\u001C0\u001C1000042:1\u001C25.00", client.TransResponse);
            }
            finally { listener.Stop(); }
        }

        [Fact]
        public void ReplyOver1024BytesWithIndicatorsIsReadWhole()
        {
            // 13 + 9 + 2000 + 10 + 14 = 2046 characters, sent in one write, which is more than a
            // single 1024-byte read holds.
            string reply = "<POSResponse><Message>" + new string('x', 2000) + "</Message></POSResponse>";
            var listener = Peer(true, reply);
            try
            {
                var client = new MsgClient("localhost", ((IPEndPoint)listener.LocalEndpoint).Port);
                Assert.True(client.SendSecureRequest("<POSRequest/>", Encoding.ASCII, 1500, true, "<POSResponse>", "</POSResponse>"));
                Assert.Equal(reply, client.TransResponse);
            }
            finally { listener.Stop(); }
        }
    }
}
