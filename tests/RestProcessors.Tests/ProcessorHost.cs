/*
 * Runs one processor exe under Mono on a free local port and exchanges framed ReqInfo/RespInfo
 * messages with it over TLS 1.2. The constructor picks the port before launch so the launch
 * argument can carry it. It may also make a private trust store folder, which Dispose deletes
 * after stopping the process. Send opens a new connection for each request, authenticates with a
 * client certificate read from the ZenbeVia assembly's resources, and unwraps the reply frame. Tag
 * then pulls single elements out of the returned XML.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using PayLinq.Tests;

namespace RestProcessors.Tests
{
    /// <summary>
    /// Starts a processor exe the way the service does (mono X.exe "port|host|..."), and talks to it
    /// the way the service's ProcessorComm.SendRequestSecure does: TLS 1.2 with the client
    /// certificate, 6-digit length + STX + ReqInfo XML + ETX, answered in the same frame.
    /// </summary>
    public sealed class ProcessorHost : IDisposable
    {
        readonly Process _process;
        /// <summary>
        /// Folder of the private trust store; it is null unless trustLocalhost was set, and
        /// Dispose's Delete call accepts null.
        /// </summary>
        readonly string _config;
        public int Port { get; private set; }

        public ProcessorHost(string exe, Func<int, string> launchArgument, bool trustLocalhost = false, string locale = null)
        {
            // Chosen before launch because launchArgument needs it. The argument built from the
            // port is wrapped in quotes so its '|' separators stay one argument.
            Port = FreePort();
            if (trustLocalhost) // a private Mono trust store that holds the stand-ins' localhost certificate
                _config = ProcessorProcess.TrustStore("localhost.crt");
            // Passed as null when empty, so nothing is set over the inherited environment.
            var env = new System.Collections.Generic.Dictionary<string, string>();
            if (_config != null) env["XDG_CONFIG_HOME"] = _config;
            if (locale != null) env["LANG"] = env["LC_ALL"] = locale; // the system's language and number format
            // The empty output handler redirects the processor's output and drops it. The call
            // waits up to 10 seconds for the port to listen and kills the process if it does not.
            _process = ProcessorProcess.Start(exe, "\"" + launchArgument(Port) + "\"", Port, env.Count == 0 ? null : env, line => { }, false, 10);
        }

        public static int FreePort() { return ProcessorProcess.FreePort(); }

        public static X509Certificate2 StandInCertificate()
        {
            return new X509Certificate2(Path.Combine(ProcessorProcess.Bin, "localhost.pfx"), "stand-in");
        }

        static X509Certificate2 ClientCertificate()
        {
            // The certificate and its password are read by reflection from the resources type,
            // with static, public and non-public flags so either visibility is found.
            Type res = typeof(ZenbeVia.MsgSvr).Assembly.GetType("ZenbeVia.GlobalResources");
            const BindingFlags flags = BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public;
            var pfx = (byte[])res.GetProperty("RenvoliaInternal_Client", flags).GetValue(null);
            var key = (string)res.GetProperty("__INTERNAL_KEY", flags).GetValue(null);
            // The password property holds comma-separated decimal byte values, which are converted
            // to bytes and read as ASCII to open the PFX.
            return new X509Certificate2(pfx, Encoding.ASCII.GetString(key.Split(',').Select(x => Convert.ToByte(x)).ToArray()));
        }

        /// <summary>Sends one ReqInfo and returns the RespInfo.</summary>
        public string Send(string reqInfo)
        {
            using (var tcp = new TcpClient("127.0.0.1", Port))
            using (var ssl = new SslStream(tcp.GetStream(), false, (s, c, ch, e) => true))
            {
                // Only TLS 1.2 is offered, and no revocation check is made.
                ssl.AuthenticateAsClient("RenvoliaService", new X509Certificate2Collection(ClientCertificate()), SslProtocols.Tls12, false);
                // One-minute limit on each Read, so a processor that never answers makes Send
                // throw instead of hanging.
                ssl.ReadTimeout = 60000;
                string msg = "\x02" + reqInfo + "\x03";
                // The six-digit prefix counts the characters of STX+XML+ETX. For "<R/>" the
                // message is 6 characters, sent as "000006" followed by the frame: 12 bytes in
                // all.
                byte[] data = Encoding.UTF8.GetBytes(msg.Length.ToString().PadLeft(6, '0') + msg);
                ssl.Write(data, 0, data.Length);
                ssl.Flush();
                var reply = new MemoryStream();
                var buf = new byte[4096];
                int n, expected = int.MaxValue;
                // expected starts at int.MaxValue, so reading goes on until the six prefix bytes
                // have arrived. It then stops once the prefix plus the announced length is in, or
                // when the stream closes.
                while (reply.Length < expected && (n = ssl.Read(buf, 0, buf.Length)) > 0)
                {
                    reply.Write(buf, 0, n);
                    if (expected == int.MaxValue && reply.Length >= 6) expected = 6 + int.Parse(Encoding.ASCII.GetString(reply.ToArray(), 0, 6));
                }
                string text = Encoding.UTF8.GetString(reply.ToArray());
                Assert(text.Length > 8 && text[6] == '\x02' && text[text.Length - 1] == '\x03', "bad frame: " + text);
                // Drops the 6-digit prefix and STX in front and ETX at the end, leaving only the
                // RespInfo XML.
                return text.Substring(7, text.Length - 8);
            }
        }

        static void Assert(bool ok, string message) { if (!ok) throw new InvalidOperationException(message); }

        /// <summary>The text of one element of a RespInfo.</summary>
        public static string Tag(string xml, string name)
        {
            // Non-greedy and Singleline, so it takes the first element with that name, even when
            // its content spans lines. The result is null when the element is missing.
            Match m = Regex.Match(xml, "<" + name + ">(.*?)</" + name + ">", RegexOptions.Singleline);
            return m.Success ? m.Groups[1].Value : null;
        }

        public void Dispose()
        {
            // The process is stopped first and its trust store folder removed after, so the folder
            // goes only once the process is gone.
            ProcessorProcess.Stop(_process);
            ProcessorProcess.Delete(_config);
        }
    }
}
