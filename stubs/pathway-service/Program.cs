// Stand-in for the PATHWAY socket service (wss://socket-service.example) that processor 027 (OMNIBridge)
// uses in CLOUD mode: a WebSocket relay over TLS between POS hosts and the Android terminals.
// Start: pathway-service [port] [terminal ids online, comma-separated; default: any] (default port 443; certificate socket-service.example.pfx beside the exe; the name
// socket-service.example must resolve to 127.0.0.1 and Mono must trust socket-service.example.crt).
// - A host connects with X-AUTH-RENVOLIA-DEVELOPERID/-APIKEY and X-RENVOLIA-IDENT-CLIENTID/-LOCATION/-REGISTER;
//   a terminal with X-RENVOLIA-IDENT-TERMINAL (its PATHWAY id). Anything else is refused (401).
// - Messages are JSON {"pathway":{id, service, clientId, location, register, terminal, hostId, result}, "data":{...}};
//   HT (0x09) is a ping, answered with LF (0x0A).
// - "cashierpay" from a host: the relay plays the terminal named in pathway.terminal (AndroidTerminal.cs rules,
//   decline rule included) and answers with the same header, result "0" and the ProcessorResponseParam fields
//   under "data". For a terminal id that is not online it answers the header alone with result "404".
// - "tablepay" from a terminal: routed to the host with the header's clientId/location/register (result "300"
//   back to the terminal when none is connected); the host's answer with the same id goes back to that terminal.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using AndroidTerminalStandIn;
using Newtonsoft.Json.Linq;

namespace PathwayServiceStandIn
{
    /// <summary>
    /// Relays JSON between POS hosts and terminals over a TLS WebSocket. Main accepts loopback
    /// connections and serves each on its own background thread: that thread completes TLS and the
    /// HTTP upgrade, adds non-terminal connections to Hosts until they close, and reads framed text
    /// messages. A tab message gets a newline back, and other messages go to Route. There, a host's
    /// cashierpay is answered in place by the shared AndroidTerminal. A terminal's tablepay is
    /// forwarded to the first host whose client, location and register headers match, and its id is
    /// kept in PendingTablePay so that the host's tablepay with that id returns to that terminal
    /// once. SendFrame locks the connection, so frames written from different threads don't
    /// interleave.
    /// </summary>
    static class Program
    {
        class Connection
        {
            public Stream Stream;
            public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public string Header(string name) { string v; return Headers.TryGetValue(name, out v) ? v : ""; }
            public bool IsTerminal { get { return Header("X-RENVOLIA-IDENT-TERMINAL") != ""; } }
        }

        static readonly AndroidTerminal Terminal = new AndroidTerminal();
        static readonly List<Connection> Hosts = new List<Connection>();
        static readonly Dictionary<long, Connection> PendingTablePay = new Dictionary<long, Connection>();
        static X509Certificate2 _certificate;
        static string[] _online;

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 443;
            _online = args.Length > 1 ? args[1].Split(',') : null;
            _certificate = new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "socket-service.example.pfx"), "stand-in");
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("pathway-service listening on 127.0.0.1:" + port);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        static void Serve(TcpClient client)
        {
            var conn = new Connection();
            try
            {
                var ssl = new SslStream(client.GetStream(), false);
                ssl.AuthenticateAsServer(_certificate, false, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, false);
                conn.Stream = ssl;
                if (!Handshake(conn)) return;
                if (!conn.IsTerminal) lock (Hosts) Hosts.Add(conn);
                Console.WriteLine("PATHWAY connected " + (conn.IsTerminal ? "terminal " + conn.Header("X-RENVOLIA-IDENT-TERMINAL")
                    : "host " + conn.Header("X-RENVOLIA-IDENT-CLIENTID") + "/" + conn.Header("X-RENVOLIA-IDENT-LOCATION") + "/" + conn.Header("X-RENVOLIA-IDENT-REGISTER")));
                string message;
                while ((message = Receive(conn)) != null)
                {
                    Console.WriteLine("PATHWAY <- " + message);
                    if (message == "\t") Send(conn, "\n");
                    else if (message.Length > 1)
                        try { Route(conn, JObject.Parse(message)); }
                        catch (Exception ex) { Console.WriteLine("PATHWAY message dropped: " + ex.Message); }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("PATHWAY connection ended: " + ex.Message + (ex.InnerException != null ? " (" + ex.InnerException.Message + ")" : ""));
            }
            finally
            {
                lock (Hosts) Hosts.Remove(conn);
                client.Close();
            }
        }

        static void Route(Connection from, JObject message)
        {
            var header = (JObject)message["pathway"];
            long id = (long)header["id"];
            string service = (string)header["service"];
            var data = message["data"] as JObject;
            if (service == "cashierpay" && !from.IsTerminal && data != null)
            {
                bool online = !string.IsNullOrWhiteSpace((string)header["terminal"]) && (_online == null || _online.Contains((string)header["terminal"]));
                header["result"] = online ? "0" : "404";
                var reply = new JObject { ["pathway"] = header };
                if (online)
                    reply["data"] = JObject.FromObject(Terminal.Process((string)data["action"], (long)data["amount"], (string)data["card"],
                        (string)data["invoice"], (string)data["voidOrigInvoiceNum"], (string)data["voidOrigTrxRefNum"]));
                Send(from, reply.ToString(Newtonsoft.Json.Formatting.None));
            }
            else if (service == "tablepay" && from.IsTerminal)
            {
                Connection host;
                lock (Hosts)
                    host = Hosts.FirstOrDefault(h => h.Header("X-RENVOLIA-IDENT-CLIENTID") == (string)header["clientId"]
                        && h.Header("X-RENVOLIA-IDENT-LOCATION") == (string)header["location"] && h.Header("X-RENVOLIA-IDENT-REGISTER") == (string)header["register"]);
                if (host == null)
                {
                    header["result"] = "300";
                    Send(from, new JObject { ["pathway"] = header }.ToString(Newtonsoft.Json.Formatting.None));
                    return;
                }
                lock (PendingTablePay) PendingTablePay[id] = from;
                header["terminal"] = from.Header("X-RENVOLIA-IDENT-TERMINAL");
                Send(host, message.ToString(Newtonsoft.Json.Formatting.None));
            }
            else if (service == "tablepay")
            {
                Connection terminal;
                lock (PendingTablePay)
                    if (PendingTablePay.TryGetValue(id, out terminal)) PendingTablePay.Remove(id);
                if (terminal != null) Send(terminal, message.ToString(Newtonsoft.Json.Formatting.None));
            }
        }

        /// <summary>Reads the HTTP upgrade request; answers 101, or 401 when the identity headers are missing.</summary>
        static bool Handshake(Connection conn)
        {
            var head = new StringBuilder();
            while (!head.ToString().EndsWith("\r\n\r\n"))
            {
                int b = conn.Stream.ReadByte();
                if (b < 0) return false;
                head.Append((char)b);
            }
            foreach (string line in head.ToString().Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries).Skip(1))
            {
                int colon = line.IndexOf(':');
                if (colon > 0) conn.Headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
            }
            bool known = conn.IsTerminal || (conn.Header("X-AUTH-RENVOLIA-DEVELOPERID") != "" && conn.Header("X-AUTH-RENVOLIA-APIKEY") != ""
                && conn.Header("X-RENVOLIA-IDENT-CLIENTID") != "" && conn.Header("X-RENVOLIA-IDENT-LOCATION") != "" && conn.Header("X-RENVOLIA-IDENT-REGISTER") != "");
            string response;
            if (conn.Header("Sec-WebSocket-Key") == "" || !known)
                response = "HTTP/1.1 401 Unauthorized\r\nContent-Length: 0\r\nConnection: close\r\n\r\n";
            else
            {
                string accept;
                using (var sha1 = SHA1.Create())
                    accept = Convert.ToBase64String(sha1.ComputeHash(Encoding.ASCII.GetBytes(conn.Header("Sec-WebSocket-Key") + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
                response = "HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept + "\r\n\r\n";
            }
            byte[] bytes = Encoding.ASCII.GetBytes(response);
            conn.Stream.Write(bytes, 0, bytes.Length);
            conn.Stream.Flush();
            return response.StartsWith("HTTP/1.1 101");
        }

        /// <summary>The next text message (fragments joined, pings answered), or null once the peer closes.</summary>
        static string Receive(Connection conn)
        {
            var payload = new MemoryStream();
            while (true)
            {
                byte[] h = ReadExactly(conn.Stream, 2);
                int opcode = h[0] & 0x0F;
                long length = h[1] & 0x7F;
                if (length == 126) { var l = ReadExactly(conn.Stream, 2); length = (l[0] << 8) | l[1]; }
                else if (length == 127) { var l = ReadExactly(conn.Stream, 8); length = 0; foreach (byte x in l) length = (length << 8) | x; }
                byte[] mask = (h[1] & 0x80) != 0 ? ReadExactly(conn.Stream, 4) : null;
                byte[] data = ReadExactly(conn.Stream, (int)length);
                if (mask != null) for (int i = 0; i < data.Length; i++) data[i] ^= mask[i % 4];
                if (opcode == 8) { SendFrame(conn, 0x88, new byte[0]); return null; }
                if (opcode == 9) { SendFrame(conn, 0x8A, data); continue; }
                if (opcode == 10) continue;
                payload.Write(data, 0, data.Length);
                if ((h[0] & 0x80) != 0) return Encoding.UTF8.GetString(payload.ToArray());
            }
        }

        static void Send(Connection conn, string text)
        {
            Console.WriteLine("PATHWAY -> " + text);
            SendFrame(conn, 0x81, Encoding.UTF8.GetBytes(text));
        }

        static void SendFrame(Connection conn, byte first, byte[] data)
        {
            var frame = new MemoryStream();
            frame.WriteByte(first);
            if (data.Length < 126) frame.WriteByte((byte)data.Length);
            else if (data.Length < 65536) { frame.WriteByte(126); frame.WriteByte((byte)(data.Length >> 8)); frame.WriteByte((byte)data.Length); }
            else { frame.WriteByte(127); for (int i = 7; i >= 0; i--) frame.WriteByte((byte)((long)data.Length >> (8 * i))); }
            frame.Write(data, 0, data.Length);
            lock (conn) { conn.Stream.Write(frame.ToArray(), 0, (int)frame.Length); conn.Stream.Flush(); }
        }

        static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) <= 0) throw new IOException("connection closed");
            return buffer;
        }
    }
}
