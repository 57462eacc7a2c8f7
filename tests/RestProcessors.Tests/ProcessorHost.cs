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

namespace RestProcessors.Tests
{
    /// <summary>
    /// Starts a processor exe the way the service does (mono X.exe "port|host|..."), and talks to it
    /// the way the service's ProcessorComm.SendRequestSecure does: TLS 1.2 with the client
    /// certificate, 6-digit length + STX + ReqInfo XML + ETX, answered in the same frame.
    /// </summary>
    public sealed class ProcessorHost : IDisposable
    {
        static readonly string Bin = Path.GetDirectoryName(new Uri(typeof(ProcessorHost).Assembly.CodeBase).LocalPath);
        readonly Process _process;
        readonly string _config;
        public int Port { get; private set; }

        public ProcessorHost(string exe, Func<int, string> launchArgument, bool trustLocalhost = false)
        {
            Port = FreePort();
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, exe) + "\" \"" + launchArgument(Port) + "\"")
            {
                UseShellExecute = false, WorkingDirectory = Bin, RedirectStandardOutput = true, RedirectStandardError = true
            };
            if (trustLocalhost)
            {
                // A private Mono trust store that holds the stand-ins' localhost certificate.
                _config = Path.Combine(Path.GetTempPath(), "restproc-" + Guid.NewGuid().ToString("N"));
                var sync = new ProcessStartInfo("cert-sync", "--quiet --user \"" + Path.Combine(Bin, "localhost.crt") + "\"") { UseShellExecute = false };
                sync.EnvironmentVariables["XDG_CONFIG_HOME"] = _config;
                using (var p = Process.Start(sync)) p.WaitForExit();
                psi.EnvironmentVariables["XDG_CONFIG_HOME"] = _config;
            }
            _process = Process.Start(psi);
            _process.OutputDataReceived += (s, e) => { };
            _process.ErrorDataReceived += (s, e) => { };
            _process.BeginOutputReadLine();
            _process.BeginErrorReadLine();
            for (int i = 0; i < 200; i++)
            {
                try { using (new TcpClient("127.0.0.1", Port)) return; }
                catch (SocketException) { if (_process.HasExited) break; Thread.Sleep(50); }
            }
            throw new InvalidOperationException(exe + " did not start listening");
        }

        public static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public static X509Certificate2 StandInCertificate()
        {
            return new X509Certificate2(Path.Combine(Bin, "localhost.pfx"), "stand-in");
        }

        static X509Certificate2 ClientCertificate()
        {
            Type res = typeof(ZenbeVia.MsgSvr).Assembly.GetType("ZenbeVia.GlobalResources");
            const BindingFlags flags = BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public;
            var pfx = (byte[])res.GetProperty("RenvoliaInternal_Client", flags).GetValue(null);
            var key = (string)res.GetProperty("__INTERNAL_KEY", flags).GetValue(null);
            return new X509Certificate2(pfx, Encoding.ASCII.GetString(key.Split(',').Select(x => Convert.ToByte(x)).ToArray()));
        }

        /// <summary>Sends one ReqInfo and returns the RespInfo.</summary>
        public string Send(string reqInfo)
        {
            using (var tcp = new TcpClient("127.0.0.1", Port))
            using (var ssl = new SslStream(tcp.GetStream(), false, (s, c, ch, e) => true))
            {
                ssl.AuthenticateAsClient("RenvoliaService", new X509Certificate2Collection(ClientCertificate()), SslProtocols.Tls12, false);
                ssl.ReadTimeout = 60000;
                string msg = "\x02" + reqInfo + "\x03";
                byte[] data = Encoding.UTF8.GetBytes(msg.Length.ToString().PadLeft(6, '0') + msg);
                ssl.Write(data, 0, data.Length);
                ssl.Flush();
                var reply = new MemoryStream();
                var buf = new byte[4096];
                int n, expected = int.MaxValue;
                while (reply.Length < expected && (n = ssl.Read(buf, 0, buf.Length)) > 0)
                {
                    reply.Write(buf, 0, n);
                    if (expected == int.MaxValue && reply.Length >= 6) expected = 6 + int.Parse(Encoding.ASCII.GetString(reply.ToArray(), 0, 6));
                }
                string text = Encoding.UTF8.GetString(reply.ToArray());
                Assert(text.Length > 8 && text[6] == '\x02' && text[text.Length - 1] == '\x03', "bad frame: " + text);
                return text.Substring(7, text.Length - 8);
            }
        }

        static void Assert(bool ok, string message) { if (!ok) throw new InvalidOperationException(message); }

        /// <summary>The text of one element of a RespInfo.</summary>
        public static string Tag(string xml, string name)
        {
            Match m = Regex.Match(xml, "<" + name + ">(.*?)</" + name + ">", RegexOptions.Singleline);
            return m.Success ? m.Groups[1].Value : null;
        }

        public void Dispose()
        {
            try { if (!_process.HasExited) { _process.Kill(); _process.WaitForExit(5000); } } catch { }
            _process.Dispose();
            try { if (_config != null) Directory.Delete(_config, true); } catch { }
        }
    }
}
