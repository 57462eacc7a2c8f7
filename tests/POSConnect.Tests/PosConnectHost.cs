using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Xml.Linq;
using ca.renvolia.POSConnect;
using Xunit;

namespace POSConnect.Tests
{
    /// <summary>
    /// POSConnect's listener as its form runs it: renvolia.ini written where POSConnectProcessor reads it (beside
    /// POSConnect.exe), the processor's events subscribed, Init() and Shutdown(). Requests go over TCP with the
    /// 6-digit length framing. The tests share the ini and the POS classes' static settings, so they run one at a time.
    /// </summary>
    public class PosConnectHost : IDisposable
    {
        readonly POSConnectProcessor _processor = new POSConnectProcessor();
        public readonly List<string> Activity = new List<string>();
        public readonly int Port = FreePort();

        public PosConnectHost(string interfaceName, string extraSettings = "")
        {
            string ini = Path.Combine(Path.GetDirectoryName(typeof(POSConnectProcessor).Assembly.Location), "renvolia.ini");
            File.WriteAllText(ini, "<Settings><POSCONNECT_IP>127.0.0.1</POSCONNECT_IP><POSCONNECT_PORT>" + Port +
                "</POSCONNECT_PORT><POSCONNECT_ENABLESSL>False</POSCONNECT_ENABLESSL><POSCONNECT_INTERFACE>" + interfaceName +
                "</POSCONNECT_INTERFACE><POSCONNECT_LOGTABLEPAY>1</POSCONNECT_LOGTABLEPAY>" + extraSettings + "</Settings>");
            _processor.OnNotifyActivty += (text, critical) => { lock (Activity) Activity.Add(text); };
            _processor.OnTransactionReceived += () => { };
            Assert.True(_processor.Init(), string.Join("\n", Activity));
        }

        static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>Sends one framed POSRequest; returns the POSResponse, or null when the connection closes without a reply.</summary>
        public XElement Send(string posRequestXml)
        {
            using (var client = new TcpClient("127.0.0.1", Port))
            {
                client.ReceiveTimeout = 30000;
                byte[] body = Encoding.UTF8.GetBytes(posRequestXml);
                byte[] frame = Encoding.ASCII.GetBytes(body.Length.ToString().PadLeft(6, '0')).Concat(body).ToArray();
                client.GetStream().Write(frame, 0, frame.Length);
                var reply = new MemoryStream();
                client.GetStream().CopyTo(reply);
                string text = Encoding.UTF8.GetString(reply.ToArray());
                if (text.Length == 0)
                    return null;
                Assert.Equal(Encoding.UTF8.GetByteCount(text) - 6, int.Parse(text.Substring(0, 6)));
                return XElement.Parse(text.Substring(6));
            }
        }

        public static int ErrorCode(XElement response)
        {
            return (int)response.Element("ErrorCode");
        }

        /// <summary>Check number to amount due (cents) of every check in the response, by number (JalsaLix adds checks in parallel).</summary>
        public static SortedDictionary<string, int> Checks(XElement response)
        {
            return new SortedDictionary<string, int>(response.Descendants("Check").ToDictionary(c => (string)c.Element("Number"), c => (int)c.Element("Amount")));
        }

        public static string Payment(string check, string server, string table, int cents, int tip, string cardType, string reference)
        {
            return "<POSRequest><TransactionCode>PostPaymentToPOS</TransactionCode><Check>" + check + "</Check><Server>" + server +
                "</Server><Table>" + table + "</Table><PaymentResponse><RespInfo><ProcessAmt>" + cents + "</ProcessAmt><TipAmt>" + tip +
                "</TipAmt><ProviderTransID>" + reference + "</ProviderTransID><CardCode>" + cardType + "</CardCode><CardCodePT>" + cardType +
                "</CardCodePT><CardNo>476173******0001</CardNo><TermRefNo>" + reference + "</TermRefNo></RespInfo></PaymentResponse></POSRequest>";
        }

        public void Dispose()
        {
            _processor.Shutdown();
        }
    }
}
