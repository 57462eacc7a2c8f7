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
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var peer = new Thread(() =>
            {
                using (var client = listener.AcceptTcpClient())
                using (var ssl = new SslStream(client.GetStream(), false))
                {
                    ssl.AuthenticateAsServer(new X509Certificate2(Path.Combine(ProcessorProcess.Bin, "localhost.pfx"), "stand-in"), false, SslProtocols.Tls12, false);
                    ssl.Read(new byte[1024], 0, 1024);
                    ssl.Write(Encoding.ASCII.GetBytes(partial));
                    Thread.Sleep(3000);
                }
            }) { IsBackground = true };
            peer.Start();
            try
            {
                var client = new MsgClient("localhost", ((IPEndPoint)listener.LocalEndpoint).Port);
                Assert.True(client.SendSecureRequest("<POSRequest/>", Encoding.ASCII, 1500, true, "<POSResponse>", "</POSResponse>"));
                Assert.Equal(partial, client.TransResponse);
            }
            finally { listener.Stop(); }
        }
    }
}
