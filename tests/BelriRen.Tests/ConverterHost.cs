/*
 * Runs the converter program as a child process and puts a test peer in place of the service it
 * forwards to. ServicePeer listens on a free loopback port and accepts one connection at a time.
 * For each connection it reads until </TRANS>, records the text, and answers with Reply after
 * putting the request's REQ_TRANS_ID into it. ConverterHost writes a Renvolia.ini naming that
 * peer's port and a fresh port for the converter. It starts BelriRen.exe in that folder, waits
 * until the port accepts connections, and then lets tests send raw messages and collect replies.
 * Dispose kills the child and deletes the folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace BelriRen.Tests
{
    /// <summary>
    /// Test peer in place of the service's POS port (not the service): it accepts the converter's
    /// connections, reads one &lt;TRANS&gt; request from each, records it and answers with the reply
    /// that the test sets, framed as the service frames it (&lt;TRANS&gt;…&lt;/TRANS&gt;, UTF-8), its
    /// reqtransid and CheckNumber taken from the request. The default reply is the one the service
    /// gives to a credit request on a fresh installation (no licence), as read from the real service.
    /// </summary>
    public sealed class ServicePeer : IDisposable
    {
        /// <summary>
        /// The {0} placeholders are filled by string.Format with the request's REQ_TRANS_ID, so
        /// reqtransid and CheckNumber echo it. For example, a request with REQ_TRANS_ID 1001 gets
        /// &lt;reqtransid&gt;1001&lt;/reqtransid&gt;.
        /// </summary>
        public const string Refusal = "<PAYLinqTransId>2633604271602</PAYLinqTransId><reqtransid>{0}</reqtransid><CheckNumber>{0}</CheckNumber>"
            + "<TransRespCode>2</TransRespCode><TransRespMsg>Request not supported</TransRespMsg><ProviderTransID></ProviderTransID>"
            + "<ProcessedAmount></ProcessedAmount><TipAmt></TipAmt><SurCharge></SurCharge><CardNo></CardNo><CardTypeUsed></CardTypeUsed>"
            + "<CardCode></CardCode><CardExpDate></CardExpDate><cardentrymode>U</cardentrymode><CustLang></CustLang><HostResponseCode></HostResponseCode>"
            + "<HostResponseMsg></HostResponseMsg><TerminalID></TerminalID><SignatureReq></SignatureReq><CustomerReceipt></CustomerReceipt><MerchantReceipt></MerchantReceipt>";

        /// <summary>
        /// Port 0 lets the system pick a free port, and Port reads it back after Start.
        /// </summary>
        readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        public readonly List<string> Requests = new List<string>();
        /// <summary>
        /// Read on each connection, so a test can replace the reply before or between requests.
        /// </summary>
        public string Reply = Refusal;

        public ServicePeer()
        {
            listener.Start();
            // A background thread, so a peer blocked in Accept does not keep the test process
            // alive.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }

        void Serve()
        {
            try
            {
                // The loop only ends when Stop in Dispose makes AcceptTcpClient throw, and those
                // exceptions are swallowed below.
                while (true)
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    {
                        StringBuilder request = new StringBuilder();
                        byte[] buffer = new byte[8192];
                        int n;
                        // Reads until the end tag has arrived or the converter closes its side
                        // (Receive returns 0). A request split over several packets is therefore
                        // still read whole.
                        while (request.ToString().IndexOf("</TRANS>", StringComparison.Ordinal) < 0 && (n = client.Client.Receive(buffer)) > 0)
                        {
                            request.Append(Encoding.ASCII.GetString(buffer, 0, n));
                        }
                        lock (Requests) Requests.Add(request.ToString());
                        // The lazy group takes the first REQ_TRANS_ID. With no such tag,
                        // Groups[1].Value is an empty string, so the echoed ids are empty.
                        string id = Regex.Match(request.ToString(), "<REQ_TRANS_ID>(.*?)</REQ_TRANS_ID>").Groups[1].Value;
                        // The request is decoded as ASCII but the reply is encoded as UTF-8,
                        // framed in <TRANS>…</TRANS>.
                        client.Client.Send(Encoding.UTF8.GetBytes("<TRANS>" + string.Format(Reply, id) + "</TRANS>"));
                    }
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        public string LastRequest
        {
            // Requests is appended on the Serve thread, so reads take the same lock. This returns
            // null before any request has arrived.
            get { lock (Requests) return Requests.Count == 0 ? null : Requests[Requests.Count - 1]; }
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }

    /// <summary>
    /// BelriRen.exe started as its users start it: from a folder holding Renvolia.ini (ConvType,
    /// BelriRenPort, RenvoliaHost/Port). One at a time: the program lets only one instance run.
    /// </summary>
    public sealed class ConverterHost : IDisposable
    {
        public readonly int Port;
        /// <summary>
        /// A GUID-named temp folder per host, so the working folder and its Renvolia.ini are never
        /// shared between runs.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "belriren-tests-" + Guid.NewGuid().ToString("N"));
        readonly Process process;

        public ConverterHost(string convType, int servicePort, string moreSettings = "", string locale = null)
        {
            // Binds to a free port, reads it and releases it at once, so the converter can be told
            // to listen there through the ini.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Directory.CreateDirectory(Folder);
            // moreSettings is pasted inside the root element as it is. One test uses this to write
            // a file that is not well-formed XML.
            File.WriteAllText(Path.Combine(Folder, "Renvolia.ini"), "<Renvolia><ConvType>" + convType + "</ConvType><BelriRenPort>" + Port
                + "</BelriRenPort><RenvoliaHost>127.0.0.1</RenvoliaHost><RenvoliaPort>" + servicePort + "</RenvoliaPort><Location>1</Location>"
                + moreSettings + "</Renvolia>");
            ProcessStartInfo start = new ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BelriRen.exe"))
            {
                UseShellExecute = false,
                WorkingDirectory = Folder,
                RedirectStandardOutput = true,
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            // LANG and LC_ALL are set only for the child, which is how a test runs the converter
            // under another locale.
            if (locale != null)
            {
                start.EnvironmentVariables["LANG"] = locale;
                start.EnvironmentVariables["LC_ALL"] = locale;
            }
            process = Process.Start(start);
            // Output is redirected and drained with a handler that discards each line. Reading it
            // keeps the child from blocking on a full pipe.
            process.OutputDataReceived += (s, e) => { };
            process.BeginOutputReadLine();
            // Retries every 100 ms until a connection succeeds. It throws if the child exits first
            // or 20 s pass. Each probe connection is opened and closed straight away.
            for (Stopwatch watch = Stopwatch.StartNew(); ; Thread.Sleep(100))
            {
                if (process.HasExited) throw new InvalidOperationException("BelriRen ended with " + process.ExitCode);
                if (watch.ElapsedMilliseconds > 20000) throw new TimeoutException("BelriRen does not listen on " + Port);
                using (Socket s = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp))
                {
                    try { s.Connect(IPAddress.Loopback, Port); break; }
                    catch (SocketException) { }
                }
            }
        }

        public TcpClient Connect()
        {
            TcpClient client = new TcpClient("127.0.0.1", Port);
            // The first Receive in Send or Read waits at most 10 s before throwing
            // SocketException.
            client.ReceiveTimeout = 10000;
            return client;
        }

        /// <summary>Reads exactly <paramref name="count"/> bytes (what the listener sends on connect).</summary>
        public static string Read(TcpClient client, int count)
        {
            byte[] buffer = new byte[count];
            int got = 0;
            while (got < count) got += client.Client.Receive(buffer, got, count - got, SocketFlags.None);
            return Latin1.GetString(buffer);
        }

        /// <summary>
        /// Latin-1 maps bytes 0–255 one-to-one to chars, so control bytes and checksum bytes in
        /// frames survive as single chars in both directions.
        /// </summary>
        public static readonly Encoding Latin1 = Encoding.GetEncoding("iso-8859-1");

        /// <summary>Sends one message and returns the reply: until the converter closes or stays quiet.</summary>
        public string Send(string message, TcpClient client = null)
        {
            // Without a caller's connection, a new one is opened here and closed in finally. A
            // passed connection stays open for further requests.
            TcpClient c = client ?? Connect();
            try
            {
                c.Client.Send(Latin1.GetBytes(message));
                StringBuilder reply = new StringBuilder();
                byte[] buffer = new byte[65536];
                try
                {
                    int n;
                    while ((n = c.Client.Receive(buffer)) > 0)
                    {
                        reply.Append(Latin1.GetString(buffer, 0, n));
                        // After the first chunk the timeout drops to 500 ms. The reply therefore
                        // ends at the close or at half a second of silence, and the resulting
                        // SocketException is swallowed. A passed connection keeps this shorter
                        // timeout afterwards.
                        c.ReceiveTimeout = 500;
                    }
                }
                catch (SocketException) { }
                return reply.ToString();
            }
            finally
            {
                if (client == null) c.Close();
            }
        }

        public void Dispose()
        {
            try
            {
                // Kills the child if it is still running, then waits up to 10 s so the
                // single-instance program has exited before the next host starts.
                if (!process.HasExited)
                {
                    process.Kill();
                }
                process.WaitForExit(10000);
            }
            catch (InvalidOperationException) { }
            // An IOException on delete is ignored, so files still held open do not fail the test.
            try { Directory.Delete(Folder, true); } catch (IOException) { }
        }
    }
}
