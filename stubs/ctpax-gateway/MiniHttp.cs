// Part of the stand-ins for the HTTP(S) hosts and terminals that processors 002, 029 and 048 call:
// a small HTTP/1.1 server (one request per connection, Connection: close), plain or TLS.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace StandIns
{
    public class HttpReq
    {
        public string Method, Path, Query = "", Body = "";
        public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public string Header(string name) { string v; return Headers.TryGetValue(name, out v) ? v : null; }

        /// <summary>Form or query fields, URL-decoded.</summary>
        public static Dictionary<string, string> Fields(string s)
        {
            var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string kv in (s ?? "").Split('&'))
            {
                if (kv.Length == 0) continue;
                int i = kv.IndexOf('=');
                d[WebUtility.UrlDecode(i < 0 ? kv : kv.Substring(0, i))] = i < 0 ? "" : WebUtility.UrlDecode(kv.Substring(i + 1));
            }
            return d;
        }
    }

    public class HttpResp
    {
        public int Status = 200;
        public string ContentType = "application/json", Body = "";
        public HttpResp(int status, string contentType, string body) { Status = status; ContentType = contentType; Body = body; }
    }

    public sealed class MiniHttp : IDisposable
    {
        readonly TcpListener _listener;
        readonly X509Certificate2 _cert;
        readonly Func<HttpReq, HttpResp> _handler;
        public int Port { get; private set; }

        public MiniHttp(int port, X509Certificate2 cert, Func<HttpReq, HttpResp> handler)
        {
            _cert = cert; _handler = handler;
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(AcceptLoop) { IsBackground = true }.Start();
        }

        void AcceptLoop()
        {
            while (true)
            {
                TcpClient c;
                try { c = _listener.AcceptTcpClient(); } catch { return; }
                new Thread(() => Serve(c)) { IsBackground = true }.Start();
            }
        }

        void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    Stream s = client.GetStream();
                    if (_cert != null)
                    {
                        var ssl = new SslStream(s, false);
                        ssl.AuthenticateAsServer(_cert, false, SslProtocols.Tls12, false);
                        s = ssl;
                    }
                    HttpReq req = Read(s);
                    if (req == null) return;
                    HttpResp resp;
                    try { resp = _handler(req); }
                    catch (Exception ex) { resp = new HttpResp(500, "text/plain", ex.Message); }
                    Console.WriteLine("{0} {1} {2} {3}-> {4} {5}", DateTime.Now.ToString("HH:mm:ss"), req.Method, req.Path + (req.Query.Length > 0 ? "?" + req.Query : ""), req.Body.Length > 0 ? "[" + req.Body + "] " : "", resp.Status, resp.Body);
                    byte[] body = Encoding.UTF8.GetBytes(resp.Body);
                    string head = "HTTP/1.1 " + resp.Status + " " + Reason(resp.Status) + "\r\nContent-Type: " + resp.ContentType +
                                  "\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n";
                    byte[] h = Encoding.ASCII.GetBytes(head);
                    s.Write(h, 0, h.Length);
                    s.Write(body, 0, body.Length);
                    s.Flush();
                }
                catch (Exception ex) { Console.WriteLine("connection error: " + ex.Message); }
            }
        }

        static string Reason(int status)
        {
            switch (status) { case 200: return "OK"; case 401: return "Unauthorized"; case 404: return "Not Found"; case 400: return "Bad Request"; default: return "Error"; }
        }

        static string ReadLine(Stream s)
        {
            var sb = new StringBuilder();
            int b;
            while ((b = s.ReadByte()) >= 0 && b != '\n') if (b != '\r') sb.Append((char)b);
            return b < 0 && sb.Length == 0 ? null : sb.ToString();
        }

        static HttpReq Read(Stream s)
        {
            string line = ReadLine(s);
            if (string.IsNullOrEmpty(line)) return null;
            string[] parts = line.Split(' ');
            var req = new HttpReq { Method = parts[0] };
            string target = parts.Length > 1 ? parts[1] : "/";
            int q = target.IndexOf('?');
            req.Path = q < 0 ? target : target.Substring(0, q);
            if (q >= 0) req.Query = target.Substring(q + 1);
            while (!string.IsNullOrEmpty(line = ReadLine(s)))
            {
                int i = line.IndexOf(':');
                if (i > 0) req.Headers[line.Substring(0, i).Trim()] = line.Substring(i + 1).Trim();
            }
            if ("100-continue".Equals(req.Header("Expect"), StringComparison.OrdinalIgnoreCase))
            {
                byte[] cont = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue\r\n\r\n");
                s.Write(cont, 0, cont.Length);
            }
            int len;
            // Only a body announced by Content-Length is read here; a request sent with
            // Transfer-Encoding: chunked arrives with an empty Body, while an HTTP/1.1 server must
            // accept chunked bodies.
            if (int.TryParse(req.Header("Content-Length"), out len) && len > 0)
            {
                byte[] buf = new byte[len];
                int got = 0, n;
                while (got < len && (n = s.Read(buf, got, len - got)) > 0) got += n;
                req.Body = Encoding.UTF8.GetString(buf, 0, got);
            }
            return req;
        }

        /// <summary>JSON string literal.</summary>
        public static string J(string v)
        {
            if (v == null) return "null";
            var sb = new StringBuilder("\"");
            foreach (char c in v)
            {
                if (c == '"' || c == '\\') sb.Append('\\').Append(c);
                else if (c < ' ') sb.Append("\\u").Append(((int)c).ToString("x4"));
                else sb.Append(c);
            }
            return sb.Append('"').ToString();
        }

        public void Dispose() { try { _listener.Stop(); } catch { } }
    }
}
