using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using PayLinq.Tests;

namespace CloverProcessor.Tests
{
    /// <summary>
    /// Starts the processor exe as the service does (mono X.exe "port|...|name=value") and sends it ReqInfo requests
    /// as the service's ProcessorComm does (through ZenbeVia.Tests' ProcessorTestClient).
    /// </summary>
    public sealed class ProcessorHost : IDisposable
    {
        internal static readonly string Bin = ProcessorProcess.Bin;
        readonly Process _process;
        public int Port { get; private set; }

        public ProcessorHost(Func<int, string> launchArgument, IDictionary<string, string> environment = null)
        {
            Port = FreePort();
            _process = ProcessorProcess.Start("ca.renvolia.paymentprocessors.Clover.exe", "\"" + launchArgument(Port) + "\"", Port, environment, line => { }, false, 10);
        }

        public static int FreePort() { return ProcessorProcess.FreePort(); }

        public string Send(string reqInfo) { return ZenbeVia.Tests.ProcessorTestClient.Send(Port, reqInfo, 60000); }

        /// <summary>The text of one element of a reply.</summary>
        public static string Tag(string xml, string name)
        {
            Match m = Regex.Match(xml, "<" + name + ">(.*?)</" + name + ">", RegexOptions.Singleline);
            return m.Success ? m.Groups[1].Value : null;
        }

        public void Dispose()
        {
            ProcessorProcess.Stop(_process);
        }
    }

    /// <summary>
    /// TEST PEER, not product code: a tiny TCP listener that answers as the service's port (32000) does for what the
    /// processor sends it. It records each message (pairing updates as RENVOLIACONFIGURATIONUPDATE XML, TablePay
    /// requests); a TablePayRequest gets the reply that the handler computes (as the service's TablePay host would).
    /// </summary>
    public sealed class ServicePeer : IDisposable
    {
        readonly TcpListener _listener;
        readonly Func<string, string> _answer;
        public readonly List<string> Received = new List<string>();
        public int Port { get; private set; }

        public ServicePeer(Func<string, string> answer = null)
        {
            _answer = answer;
            _listener = new TcpListener(IPAddress.Loopback, 0);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(Loop) { IsBackground = true }.Start();
        }

        void Loop()
        {
            while (true)
            {
                TcpClient client;
                try { client = _listener.AcceptTcpClient(); } catch { return; }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        void Serve(TcpClient client)
        {
            using (client)
            {
                var data = new MemoryStream();
                var buffer = new byte[8192];
                var stream = client.GetStream();
                client.ReceiveTimeout = 5000;
                try
                {
                    string text;
                    do
                    {
                        int n = stream.Read(buffer, 0, buffer.Length);
                        if (n <= 0) break;
                        data.Write(buffer, 0, n);
                        text = Encoding.UTF8.GetString(data.ToArray());
                    } while (!Regex.IsMatch(text.TrimEnd(), "</[A-Za-z]+>$"));
                }
                catch (IOException) { }
                string message = Encoding.UTF8.GetString(data.ToArray());
                lock (Received) Received.Add(message);
                string reply = _answer == null ? null : _answer(message);
                if (reply != null)
                {
                    byte[] bytes = Encoding.UTF8.GetBytes(reply);
                    stream.Write(bytes, 0, bytes.Length);
                }
            }
        }

        public string WaitFor(Func<string, bool> match, int timeoutMs = 10000)
        {
            DateTime end = DateTime.Now.AddMilliseconds(timeoutMs);
            while (DateTime.Now < end)
            {
                lock (Received)
                    foreach (var m in Received)
                        if (match(m)) return m;
                Thread.Sleep(50);
            }
            return null;
        }

        public void Dispose() { _listener.Stop(); }
    }
}
