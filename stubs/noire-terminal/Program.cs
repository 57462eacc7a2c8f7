// Stand-in for the TD "Noire" payment terminal's HTTP ECR interface that processor 048 calls:
// POST /cgi-bin/cardpayment (text/xml <Request Type="Purchase|Refund|Void" TranId Version="1.0">),
// GET / (ping), GET /cgi-bin/admin/initialize?terminalid=&ip=&port=&date=&clearmem= (TMS download).
// Replies are computed from the request: <Response> with the requested amount as TotalAmount,
// a generated AuthCode, Trace and RRN; a void finds its purchase or refund by Trace and the last
// four digits of the card. Initialization opens a TCP connection to the TMS ip:port it is given
// and answers "response=000" when it connects, "response=101" when it can't, "response=051" when
// a parameter is missing. With a "user:password" argument every request needs that Basic
// authorization (else HTTP 401).
// Decline rule (by the cents of the amount): ..51 -> ResponseCode 201 (online declined);
// ..52 -> 999 with PosInput Reason VoiceReferral and the referral phone number.
// Other refusals: an unknown Type -> 052, a missing Amount -> 051, a Version other than 1.0 -> 053,
// a void with no matching record -> 250.
// Start: mono noire-terminal.exe [port] [user:password]   (default 47048, plain HTTP)
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace StandIns
{
    public class NoireTerminal
    {
        class Trx { public string Trace, Last4, Amount; public bool Voided; }

        const string ReferralPhone = "18005550199";
        readonly object _lock = new object();
        readonly List<Trx> _journal = new List<Trx>();
        readonly Random _random = new Random();
        int _trace = 0;
        readonly string _basic;

        NoireTerminal(string credentials)
        {
            _basic = string.IsNullOrEmpty(credentials) ? null : "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(credentials));
        }

        public static MiniHttp Start(int port, string credentials = null)
        {
            return new MiniHttp(port, null, new NoireTerminal(credentials).Handle);
        }

        static void Main(string[] args)
        {
            using (var http = Start(args.Length > 0 ? int.Parse(args[0]) : 47048, args.Length > 1 ? args[1] : null))
            {
                Console.WriteLine("Noire terminal stand-in on http://127.0.0.1:" + http.Port);
                Thread.Sleep(Timeout.Infinite);
            }
        }

        HttpResp Handle(HttpReq req)
        {
            if (_basic != null && req.Header("Authorization") != _basic)
                return new HttpResp(401, "text/plain", "Unauthorized");
            if (req.Method == "GET" && req.Path == "/")
                return new HttpResp(200, "text/html", "<html><body>Noire ECR ready</body></html>");
            if (req.Method == "GET" && req.Path == "/cgi-bin/admin/initialize")
                return new HttpResp(200, "text/plain", "response=" + Initialize(HttpReq.Fields(req.Query)));
            if (req.Method == "POST" && req.Path == "/cgi-bin/cardpayment")
            {
                lock (_lock) return new HttpResp(200, "text/xml", Payment(XElement.Parse(req.Body)).ToString(SaveOptions.DisableFormatting));
            }
            return new HttpResp(404, "text/plain", "Not Found");
        }

        static string Initialize(Dictionary<string, string> q)
        {
            string id, ip, port; int p;
            if (!q.TryGetValue("terminalid", out id) || id.Length == 0 || !q.TryGetValue("ip", out ip) || ip.Length == 0 ||
                !q.TryGetValue("port", out port) || !int.TryParse(port, out p))
                return "051";
            try
            {
                using (var tms = new TcpClient())
                {
                    if (!tms.ConnectAsync(ip, p).Wait(3000)) return "101";
                    return "000";
                }
            }
            catch { return "101"; }
        }

        XElement Payment(XElement req)
        {
            string type = (string)req.Attribute("Type");
            var resp = new XElement("Response", new XAttribute("Type", type ?? ""), new XAttribute("TranId", (string)req.Attribute("TranId") ?? ""));
            DateTime now = DateTime.Now;
            Func<string, XElement> done = code =>
            {
                resp.Add(new XElement("ResponseCode", code), new XElement("Date", now.ToString("yyyyMMdd")), new XElement("Time", now.ToString("HHmmss")));
                return resp;
            };
            if ((string)req.Attribute("Version") != "1.0") return done("053");
            if (type != "Purchase" && type != "Refund" && type != "Void") return done("052");

            Trx t;
            if (type == "Void")
            {
                string trace = (string)req.Element("Trace"), last4 = (string)req.Element("Last4DigitsOfPan");
                t = _journal.Find(x => x.Trace == trace && x.Last4 == last4 && !x.Voided);
                if (t == null) return done("250");
                t.Voided = true;
            }
            else
            {
                long cents;
                if (!long.TryParse((string)req.Element("Amount"), out cents) || cents <= 0) return done("051");
                if (cents % 100 == 51)
                {
                    resp.Add(new XElement("HostResponseCode", "05"));
                    return done("201");
                }
                if (cents % 100 == 52)
                {
                    resp.Add(new XElement("PosInput", new XElement("Reason", "VoiceReferral"), new XElement("PhoneNumber", ReferralPhone)));
                    return done("999");
                }
                t = new Trx { Trace = (++_trace).ToString("D6"), Last4 = "1111", Amount = cents.ToString() };
                _journal.Add(t);
            }
            done("000");
            resp.Add(new XElement("MerchantNumber", "M0001"), new XElement("TerminalID", "T0001"), new XElement("Trace", t.Trace),
                new XElement("AccountType", "C"), new XElement("CardBrand", "VI"), new XElement("CardEntryMethod", "C"),
                new XElement("TotalAmount", t.Amount), new XElement("TipAmount", "0"), new XElement("EmvAID", "A0000000031010"),
                new XElement("EmvTVR", "0000000000"), new XElement("EmvAppName", "VISA CREDIT"), new XElement("EmvTSI", "E800"),
                new XElement("AuthCode", _random.Next(100000, 999999).ToString()), new XElement("RRN", now.ToString("HHmmss") + t.Trace),
                new XElement("AccountNumber", "************" + t.Last4), new XElement("CardLanguageCode", "1"), new XElement("SignatureRequired", "N"));
            if (req.Element("Invoice") != null) resp.Add(new XElement("Invoice", (string)req.Element("Invoice")));
            return resp;
        }
    }
}
