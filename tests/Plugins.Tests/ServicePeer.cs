// Test helper, not a stand-in: a small TCP peer on 127.0.0.1 that answers POS <TRANS> requests the way the
// service's TCPClientReq does (reads until </TRANS>, whatever the case; replies "<TRANS>" + the response tags
// + "</TRANS>" in UTF-8 and leaves the connection to the client). Each test gives the rule that computes the reply.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace Plugins.Tests
{
    /// <summary>
    /// The reply rule given at construction is called once for each received request, on that
    /// connection's own thread. Every parsed request and its raw text are kept so a test can
    /// inspect them afterwards.
    /// </summary>
    public sealed class ServicePeer : IDisposable
    {
        /// <summary>
        /// Port 0 lets the operating system pick a free loopback port. Port reads the chosen one,
        /// which exists only after Start, and the constructor has already called Start.
        /// </summary>
        private readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly Func<Dictionary<string, string>, string> _reply;
        /// <summary>
        /// Requests and Raw grow together under a lock on Requests, so index i in both lists refers
        /// to the same request.
        /// </summary>
        public readonly List<Dictionary<string, string>> Requests = new List<Dictionary<string, string>>();
        public readonly List<string> Raw = new List<string>();

        public int Port => ((IPEndPoint)_listener.LocalEndpoint).Port;

        public ServicePeer(Func<Dictionary<string, string>, string> reply)
        {
            _reply = reply;
            _listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        /// <summary>The service's reply for an approved request: the processed amount is the requested one.</summary>
        public static string Approved(Dictionary<string, string> r, string receipt = "APPROVED 00\nTHANK YOU") =>
            Tags("PAYLinqTransId", "PL" + r.Get("REQ_TRANS_ID"), "reqtransid", r.Get("REQ_TRANS_ID"), "CheckNumber", r.Get("REQ_TRANS_ID"),
                 "TransRespCode", "0", "TransRespMsg", "APPROVED", "ProviderTransID", "AUTH" + r.Get("REQ_TRANS_ID"),
                 "ProcessedAmount", r.Get("AMOUNT"), "TipAmt", "0", "SurCharge", "0", "Donation", "0", "CardNo", "************1111",
                 "CardCode", "VI", "cardentrymode", "C", "CustomerName", "TEST CARD", "SignatureReq", "0", "EmvName", "VISA CREDIT",
                 "CustomerReceipt", receipt, "MerchantReceipt", receipt) + Tags("CardCodePT", "VISA");

        /// <summary>The service's refusal of a credit request on an installation without a licence (TransRespCode 2).</summary>
        public static string NotLicensed(Dictionary<string, string> r) =>
            Tags("PAYLinqTransId", "1", "TransRespCode", "2", "TransRespMsg", "Request not supported", "cardentrymode", "U");

        /// <summary>
        /// Takes name/value pairs and writes each pair as &lt;name&gt;value&lt;/name&gt; without
        /// escaping the value. For example, Tags("A","1","B","2") gives
        /// "&lt;A&gt;1&lt;/A&gt;&lt;B&gt;2&lt;/B&gt;". An odd count throws when it reaches the
        /// missing value.
        /// </summary>
        public static string Tags(params string[] kv)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < kv.Length; i += 2) sb.Append('<').Append(kv[i]).Append('>').Append(kv[i + 1]).Append("</").Append(kv[i]).Append('>');
            return sb.ToString();
        }

        /// <summary>
        /// Each connection gets its own background thread, so a slow client does not hold up the
        /// next accept. Once Dispose stops the listener, AcceptTcpClient throws and the empty catch
        /// ends the loop.
        /// </summary>
        private void Accept()
        {
            try
            {
                while (true)
                {
                    var client = _listener.AcceptTcpClient();
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }
            catch (Exception) { }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            {
                var stream = client.GetStream();
                var sb = new StringBuilder();
                var buf = new byte[4096];
                // The whole text so far is upper-cased and searched again after each read, so a
                // closing tag split across two reads is still found.
                while (sb.ToString().ToUpper().IndexOf("</TRANS>") < 0)
                {
                    int n = stream.Read(buf, 0, buf.Length);
                    // If the client closes before the closing tag arrives, nothing is recorded and
                    // no reply is sent.
                    if (n <= 0) return;
                    sb.Append(Encoding.UTF8.GetString(buf, 0, n));
                }
                var tags = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                // The backreference makes each match close with its own name, and [^<]* keeps only
                // leaf tags, so the enclosing TRANS element never becomes a key. A tag that
                // appears twice keeps its last value.
                foreach (Match m in Regex.Matches(sb.ToString(), @"<(\w+)>([^<]*)</\1>", RegexOptions.IgnoreCase))
                    tags[m.Groups[1].Value] = m.Groups[2].Value;
                lock (Requests) { Requests.Add(tags); Raw.Add(sb.ToString()); }
                byte[] reply = Encoding.UTF8.GetBytes("<TRANS>" + _reply(tags) + "</TRANS>");
                stream.Write(reply, 0, reply.Length);
                // Shutting down only the send side marks the end of the reply. The loop below then
                // drains input until the client closes its end, and only then does the using
                // dispose the socket.
                client.Client.Shutdown(SocketShutdown.Send);
                try { while (stream.Read(buf, 0, buf.Length) > 0) { } } catch (Exception) { }
            }
        }

        public void Dispose() => _listener.Stop();
    }

    internal static class DictExt
    {
        /// <summary>
        /// A missing key gives an empty string instead of throwing. Approved relies on this when it
        /// builds tags from a request that lacks a field.
        /// </summary>
        public static string Get(this Dictionary<string, string> d, string key) => d.TryGetValue(key, out var v) ? v : "";
    }
}
