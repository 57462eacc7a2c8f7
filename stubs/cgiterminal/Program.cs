// Stand-in for the networked card terminal with the HTTP "cgi.html" interface that the processors
// 005 Calmevik, 006 SolmeTra and 017 GlobalCalmevikPATTZSeries drive. It is not the device: it is a
// small terminal of its own that computes every reply from the request and from its own journal.
//
// Start: mono out/stubs/cgiterminal/cgiterminal.exe [port]   (default port 8811, on 127.0.0.1)
// Requests (GET; the same under /spin/ for terminals on port 80):
//   /index.html                                   ping: a small page
//   /cgi.html?TerminalTransaction=<request>..</request>   (URL-decoded; %22 is a quote)
//   /cgi.html?Printer=<request><RegisterId/><printer width="24">text</printer></request>
// Rules of this terminal:
//   Sale/Return approve the requested Amount with a new 6-digit AuthCode; InvNum/RefID echo the
//     request's InvNum/RefId; Credit or Card reads as VISA ****1111, Debit as DEBIT ****0119,
//     EBT types as EBT ****7706; each is kept in the journal under its RefId.
//   Decline: an amount ending in 51 cents -> ResultCode 1, RespMSG DECLINED.
//   Slow card: an amount ending in 98 cents -> journaled at once, but the reply is held 3 s.
//   Busy: an amount ending in 03 cents -> HTTP 403 the first time its RefId is seen.
//   Void, TipAdjust (AuthCode and AcntLast4 must match) and Status look the RefId up in the
//     journal; an unknown or voided one -> ResultCode 2, RespMSG NOT FOUND. A void carries no AuthCode.
//   Settle closes the batch: count, tips and net total of the approved, unvoided entries since the
//     last settle; an empty batch -> ResultCode 5, BATCH EMPTY.
//   UserChoice: the customer presses Next while it is offered, then picks the first choice.
//   UserInput: the customer types the default if there is one, else digits 1234567890 cut to maxlen (4).
//   SetParam: each parameter's value is kept per RegisterId. Printer: the text is printed (logged).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace CgiTerminal
{
    public class Terminal
    {
        class Txn
        {
            public string RefId, InvNum, RegisterId, TransType, CardType, Last4, AuthCode, Reply;
            public decimal Amount, Tip;
            public bool Approved, Voided, Settled;
        }

        readonly object _sync = new object();
        readonly Dictionary<string, Txn> _journal = new Dictionary<string, Txn>();
        readonly HashSet<string> _busyShown = new HashSet<string>();
        readonly Random _random = new Random();
        HttpListener _listener;
        int _batch = 1;

        public int SlowMilliseconds = 3000;
        /// <summary>SetParam values, keyed "RegisterId/Parameter".</summary>
        public readonly Dictionary<string, string> Settings = new Dictionary<string, string>();
        public readonly List<string> Printed = new List<string>();

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8811;
            new Terminal().Start(port);
            Console.WriteLine("cgiterminal listening on 127.0.0.1:" + port);
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start(int port)
        {
            _listener = new HttpListener();
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            new Thread(() =>
            {
                while (true)
                {
                    HttpListenerContext ctx;
                    try { ctx = _listener.GetContext(); } catch { return; }
                    ThreadPool.QueueUserWorkItem(_ => Serve(ctx));
                }
            }) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            _listener.Close();
        }

        void Serve(HttpListenerContext ctx)
        {
            int status = 200, delay = 0;
            string body;
            try
            {
                string path = ctx.Request.Url.AbsolutePath.ToLowerInvariant();
                string raw = ctx.Request.RawUrl;
                var query = new Dictionary<string, string>();
                if (raw.IndexOf('?') >= 0)
                {
                    foreach (string pair in raw.Substring(raw.IndexOf('?') + 1).Split('&'))
                    {
                        int eq = pair.IndexOf('=');
                        if (eq > 0)
                            query[pair.Substring(0, eq)] = Uri.UnescapeDataString(pair.Substring(eq + 1));
                    }
                }
                Console.WriteLine("<- " + path + " " + string.Join(" ", query.Select(x => x.Key + "=" + x.Value)));
                if (path.EndsWith("/index.html"))
                    body = "<html><body>cgiterminal ready</body></html>";
                else if (!path.EndsWith("/cgi.html"))
                {
                    status = 404;
                    body = "";
                }
                else if (query.ContainsKey("Printer"))
                    body = Print(XElement.Parse(query["Printer"]));
                else if (query.ContainsKey("TerminalTransaction"))
                    body = Transaction(XElement.Parse(query["TerminalTransaction"]), ref status, ref delay);
                else
                    body = Reply("9", "NO REQUEST");
            }
            catch (Exception ex)
            {
                body = Reply("9", "FORMAT ERROR " + ex.Message.Replace('<', ' ').Replace('>', ' '));
            }
            Console.WriteLine("-> " + status + " " + body);
            try
            {
                if (delay > 0)
                    Thread.Sleep(delay);
                byte[] data = Encoding.UTF8.GetBytes(body);
                ctx.Response.StatusCode = status;
                ctx.Response.ContentType = "text/xml";
                ctx.Response.ContentLength64 = data.Length;
                ctx.Response.OutputStream.Write(data, 0, data.Length);
                ctx.Response.Close();
            }
            catch
            {
                // The caller stopped waiting (its timeout); the journal already holds the result.
            }
        }

        static string V(XElement req, string name)
        {
            XElement e = req.Element(name);
            return e == null ? "" : e.Value.Trim();
        }

        static string Money(decimal value)
        {
            return value.ToString("0.00", CultureInfo.InvariantCulture);
        }

        static string Reply(string resultCode, string message, string extra = "")
        {
            return "<response><ResultCode>" + resultCode + "</ResultCode><RespMSG>" + message + "</RespMSG>" + extra + "</response>";
        }

        string Transaction(XElement req, ref int status, ref int delay)
        {
            string register = V(req, "RegisterId");
            if (req.Element("UserChoice") != null)
                return Menu(req.Element("UserChoice"));
            if (req.Element("UserInput") != null)
                return Input(req.Element("UserInput"));
            if (req.Element("SetParam") != null)
            {
                lock (_sync)
                    foreach (XElement p in req.Element("SetParam").Elements())
                        Settings[register + "/" + p.Name.LocalName] = (string)p.Attribute("value") ?? p.Value;
                return "<response><ResultCode>0</ResultCode><Message>Success</Message></response>";
            }

            string refId = V(req, "RefId");
            decimal amount = decimal.Parse("0" + V(req, "Amount").Replace(',', '.'), CultureInfo.InvariantCulture);
            int cents = (int)(amount * 100 % 100);
            lock (_sync)
            {
                Txn t;
                _journal.TryGetValue(refId, out t);
                switch (V(req, "TransType"))
                {
                    case "Sale":
                    case "Return":
                        if (cents == 3 && _busyShown.Add(refId))
                        {
                            status = 403;
                            return "";
                        }
                        string payment = V(req, "PaymentType");
                        t = new Txn
                        {
                            RefId = refId,
                            InvNum = V(req, "InvNum") == "" ? refId : V(req, "InvNum"),
                            RegisterId = register,
                            TransType = V(req, "TransType"),
                            Amount = amount,
                            Approved = cents != 51,
                            CardType = payment == "Debit" ? "DEBIT" : payment.StartsWith("EBT") ? "EBT" : "VISA",
                        };
                        t.Last4 = t.CardType == "DEBIT" ? "0119" : t.CardType == "EBT" ? "7706" : "1111";
                        t.AuthCode = t.Approved ? _random.Next(100000, 1000000).ToString() : "";
                        t.Reply = TxnReply(t, t.Approved ? "0" : "1", t.Approved ? "APPROVED" : "DECLINED", t.AuthCode, t.Amount);
                        _journal[refId] = t;
                        if (cents == 98)
                            delay = SlowMilliseconds;
                        return t.Reply;
                    case "Void":
                        if (t == null || !t.Approved || t.Voided)
                            return Reply("2", "NOT FOUND", "<RefID>" + refId + "</RefID>");
                        t.Voided = true;
                        return TxnReply(t, "0", "VOIDED", "", t.Amount);
                    case "TipAdjust":
                        if (t == null || !t.Approved || t.Voided || t.AuthCode != V(req, "AuthCode") || t.Last4 != V(req, "AcntLast4"))
                            return Reply("2", "NOT FOUND", "<RefID>" + refId + "</RefID>");
                        t.Tip = decimal.Parse("0" + V(req, "Tip").Replace(',', '.'), CultureInfo.InvariantCulture);
                        t.Reply = TxnReply(t, "0", "TIP ADJUSTED", t.AuthCode, t.Amount + t.Tip);
                        return t.Reply;
                    case "Status":
                        return t == null ? Reply("2", "NOT FOUND", "<RefID>" + refId + "</RefID>") : t.Reply;
                    case "Settle":
                        var open = _journal.Values.Where(x => x.Approved && !x.Voided && !x.Settled).ToList();
                        if (open.Count == 0)
                            return Reply("5", "BATCH EMPTY", "<ExtData>ResultCode=5,BatchNum=" + _batch + ",Rsp=BATCH EMPTY</ExtData>");
                        decimal tips = open.Sum(x => x.Tip);
                        decimal total = open.Sum(x => x.TransType == "Return" ? -x.Amount : x.Amount + x.Tip);
                        open.ForEach(x => x.Settled = true);
                        return Reply("0", "BATCH CLOSED", "<ExtData>ResultCode=0,BatchNum=" + _batch++ + ",Rsp=BATCH CLOSED,Count=" + open.Count
                            + ",TipAmt=" + Money(tips) + ",TotalAmt=" + Money(total) + "</ExtData>");
                    default:
                        return Reply("9", "UNSUPPORTED " + V(req, "TransType"));
                }
            }
        }

        string TxnReply(Txn t, string resultCode, string message, string authCode, decimal total)
        {
            return Reply(resultCode, message,
                "<AuthCode>" + authCode + "</AuthCode><InvNum>" + t.InvNum + "</InvNum><RefID>" + t.RefId + "</RefID>"
                + "<ExtData>InvNum=" + t.InvNum + ",CardType=" + t.CardType + ",BatchNum=" + _batch + ",Tip=" + Money(t.Tip)
                + ",AcntLast4=" + t.Last4 + ",Name=TEST%20CARDHOLDER,EntryType=" + (t.CardType == "EBT" ? "Swipe" : "Chip")
                + ",TotalAmt=" + Money(total) + "</ExtData>"
                + (t.CardType == "EBT" ? "" : "<EMVData>AID=" + (t.CardType == "DEBIT" ? "A0000000980840" : "A0000000031010")
                + ",AppName=" + t.CardType + ",TVR=0000000000,TSI=E800</EMVData>"));
        }

        static string Menu(XElement menu)
        {
            var choices = menu.Elements("Choice").Select(c => c.Value).ToList();
            if (choices.Count == 0)
                return "<response><Message>Cancelled</Message></response>";
            string pick = choices.Contains("Next") ? "Next" : choices[0];
            return "<response><Message>Success</Message><UserChoice>" + pick + "</UserChoice></response>";
        }

        static string Input(XElement input)
        {
            string value = (string)input.Attribute("default");
            if (string.IsNullOrEmpty(value))
            {
                int maxlen;
                if (!int.TryParse((string)input.Attribute("maxlen"), out maxlen) || maxlen <= 0)
                    maxlen = 4;
                value = "1234567890".Substring(0, Math.Min(10, maxlen));
            }
            return "<response><Message>Success</Message><UserInput>" + value + "</UserInput></response>";
        }

        string Print(XElement req)
        {
            XElement printer = req.Element("printer");
            string text = printer == null ? "" : string.Concat(printer.Nodes().Select(n => n.ToString(SaveOptions.DisableFormatting)));
            lock (_sync)
                Printed.Add(V(req, "RegisterId") + ": " + text);
            return "<response><Message>Success</Message></response>";
        }
    }
}
