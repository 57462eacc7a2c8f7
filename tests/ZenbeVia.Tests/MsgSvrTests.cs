/*
 * Starts a real MsgSvr on a free loopback port for each test, since xUnit builds a new class
 * instance per test, and wires up one handler the way a processor does. Requests get a RespInfo
 * that echoes the amount and action, and configuration messages get "OFFLINE" followed by the
 * update's flag. Disconnects record the client token. The "Listening on port" status lets the
 * constructor wait until the server accepts connections. Tests reach the server through
 * ProcessorTestClient.
 */
using System;
using System.Net;
using System.Net.Security;
using System.Security.Authentication;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using Xunit;

namespace ZenbeVia.Tests
{
    /// <summary>A processor's listener as each processor's Main joins it: MsgSvr, PortToListen, a MessageProcessor handler, Listen4Request.</summary>
    public sealed class MsgSvrTests : IDisposable
    {
        readonly MsgSvr _server = new MsgSvr();
        /// <summary>
        /// Field initializers run before the constructor body, so the port is chosen before MsgSvr
        /// is told to use it.
        /// </summary>
        readonly int _port = FreePort();
        readonly ManualResetEventSlim _listening = new ManualResetEventSlim();
        /// <summary>
        /// Set by the CLOSE_CLIENT event, so a test can wait for the server to release a client.
        /// </summary>
        readonly ManualResetEventSlim _disconnected = new ManualResetEventSlim();
        string _disconnectedToken, _requestToken;

        public MsgSvrTests()
        {
            _server.PortToListen = _port;
            // Subscribed before Listen4Request starts, so the first status event, which releases
            // the constructor, is not missed.
            _server.MessageProcessor += (sender, e) =>
            {
                switch (e.EventType)
                {
                    case MsgDataEvent.MsgType.Request:
                        // The way a processor answers: read the <ReqInfo>, write a <RespInfo>.
                        var request = new ProcessorRequestParamCrDB();
                        request.DeSerializeXMLRequest(e.MsgValue);
                        // Kept so a test can check that the later CLOSE_CLIENT comes for the same
                        // client.
                        _requestToken = e.ClientToken;
                        e.ResponseValue = new ProcessorResponseParam { ResponseCode = "0", ApprovedAmount = request.Amount, Verbiage = "APPROVED " + request.Action }.SerializeResponse();
                        break;
                    case MsgDataEvent.MsgType.Configuration:
                        var update = new ProcessorRuntimeConfigurationUpdate { Xml = e.MsgValue };
                        // A bool formats as "True" or "False", so an offline update yields
                        // "OFFLINE True".
                        e.ResponseValue = "OFFLINE " + update.UseOfflineMode;
                        break;
                    case MsgDataEvent.MsgType.CLOSE_CLIENT:
                        _disconnectedToken = e.ClientToken;
                        _disconnected.Set();
                        break;
                    case MsgDataEvent.MsgType.Status:
                        if (e.MsgValue.StartsWith("Listening on port")) _listening.Set();
                        break;
                }
            };
            // Listen4Request blocks, so it runs on a background thread that cannot keep the test
            // process alive.
            new Thread(() => _server.Listen4Request(false)) { IsBackground = true }.Start();
            Assert.True(_listening.Wait(5000), "MsgSvr did not start listening");
        }

        public void Dispose()
        {
            // MsgSvr has no stop of its own: stopping its listener ends Listen4Request.
            var listener = (TcpListener)typeof(MsgSvr).GetField("m_objTCPListener", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(_server);
            listener.Stop();
        }

        static int FreePort()
        {
            // Port 0 makes the OS assign a free port, which is read back and released so MsgSvr
            // can bind it.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        [Fact]
        public void TlsRequestIsAnsweredByTheHandlerAndTheClientIsReleased()
        {
            var request = new ProcessorRequestParamCrDB { Amount = "1234", Action = "00", TransTO = "30000", CompType = "127.0.0.1", SerialPort = "9999" };
            var reply = ProcessorTestClient.Send(_port, request.SerializeRequest());

            var response = new ProcessorResponseParam();
            response.DeSerializeXMLResponse(reply);
            Assert.StartsWith("<RespInfo>", reply);
            Assert.Equal("0", response.ResponseCode);
            Assert.Equal("1234", response.ApprovedAmount);
            Assert.Equal("APPROVED 00", response.Verbiage);
            // After answering, the server raises CLOSE_CLIENT with the same token it gave the
            // request.
            Assert.True(_disconnected.Wait(5000));
            Assert.Equal(_requestToken, _disconnectedToken);
        }

        [Fact]
        public void ReplyWithNonAsciiTextArrivesWhole()
        {
            // Non-ASCII characters make the frame's UTF-8 byte count larger than its character
            // count, since 'é' and 'à' take two bytes each.
            var request = new ProcessorRequestParamCrDB { Amount = "500", Action = "Approuvé à Montréal", TransTO = "30000" };
            var reply = ProcessorTestClient.Send(_port, request.SerializeRequest());

            var response = new ProcessorResponseParam();
            response.DeSerializeXMLResponse(reply);
            // Ending in </RespInfo> shows the reply was read to its full byte length.
            Assert.EndsWith("</RespInfo>", reply);
            Assert.Equal("APPROVED Approuvé à Montréal", response.Verbiage);
        }

        [Fact]
        public void ClientThatClosesBeforeSendingAFrameIsReleased()
        {
            // Completes a handshake with no client certificate while accepting any server
            // certificate, then closes without sending a frame; the server still has to raise
            // CLOSE_CLIENT.
            using (var client = new TcpClient("127.0.0.1", _port))
            using (var ssl = new SslStream(client.GetStream(), false, (s, c, ch, e) => true))
                ssl.AuthenticateAsClient("RenvoliaService", null, SslProtocols.Tls12, false);
            Assert.True(_disconnected.Wait(5000));
        }

        [Fact]
        public void RuntimeConfigurationUpdateReachesTheConfigurationHandler()
        {
            var update = new ProcessorRuntimeConfigurationUpdate { UseOfflineMode = true };
            // The update's XML goes out as the frame payload and comes back as the handler's plain
            // string, with the framing removed by Send.
            Assert.Equal("OFFLINE True", ProcessorTestClient.Send(_port, update.Xml));
        }

        [Fact]
        public void FrameWithoutStxEtxGetsTheInvalidFormatAnswer()
        {
            // SendRaw sends the body without STX and ETX and returns the reply with them still in
            // place, so the expected answer includes both.
            Assert.Equal("\x02-1^Invalid data format^^^^^\x03", ProcessorTestClient.SendRaw(_port, "<ReqInfo><Amount>100</Amount></ReqInfo>"));
        }
    }
}
