// Stand-in for the UNIO (Android) terminal that processor 001 drives: its semi-integrated payment app
// (package ca.renvolia.paswt) and its pay-at-table app. Not the device: a small terminal of its own that speaks the
// UNIO XML as the processor reads it and computes each answer from the request and its own journal.
//
// Wire: each message is 6 ASCII digits (the UTF-8 byte length) and a <UNIO> document; the service's UNIO add-in
// sends its Print as one unframed <UNIO> document, which is kept in Notices like the rest (what the terminal printed).
//   - The terminal listens on its own port for the processor's notices (plain TCP, or TLS when the first byte is a
//     TLS handshake; certificate: the UNIO pair of processor 001).
//   - It calls the processor on the processor's UNIO port P (plain) or P + 10 (TLS, --tls), one message per
//     connection, and reads the framed reply.
// Semi-integrated: on a "request pending" notice (ACTION 3) it fetches the request (ACTION 4, GetRequestPending) and
// runs the ExecuteRequest (ACTION 200) of the payment app: TransType SALE, AUTH, REFUND (Amount), TIPADJUST
// (PaymentId, TipAmount), VOID (PaymentId, OrderId). It then sends the result (ACTION 201) as the semi-integrated
// app (APPID DE949E83-5EA6-43C2-8B0C-039DD00B57F7) with FORMRESULTS.
// Rules of this terminal:
//   - SALE/AUTH/REFUND approve the requested amount: a new 6-character auth code, payment id (also the trace) and
//     order id; the card brand follows the whole dollars mod 4 (VISA, MC, AMEX, DEBIT); up to 100.00 tapped (C),
//     above inserted (I). Each approval is kept in the journal.
//   - Amount 0 or less: ERROR "Invalid amount". Cents 51: ERROR "DECLINED". Cents 52: CANCEL (customer cancelled).
//   - TIPADJUST: an approved, not voided AUTH of the journal by payment id; VOID: by payment id and order id, once.
//     Otherwise ERROR with the reason. A request while a payment is running: INUSE.
// Pay-at-table: PayAtTable() plays the server and the guest at the terminal's TablePay app: it starts the app
// (ACTION 2, or ACTION 5 LANG_FR / LANG_EN for the language), then answers each screen the processor sends by its
// LAYOUT: the server/table/check inputs (ACTION 21), the table and check lists (ACTION 11, the given number or the
// first item), the payment methods (ACTION 11, PAYMENTMETHOD_<method> and the amount to pay), the cash screen (the
// amount due tendered), the gift card screen (the card number) and the card payment (ExecuteRequest of the payment app, answered as ACTION 201 with a
// transactionresult <RespInfo>, by the rules above), until the processor resets the terminal (ACTION 999). The
// server/table/check screen is answered once (shown again after a wrong entry, it is cancelled: RESULTTYPE 1), and
// the payment screens are cancelled once the visit's payments are made.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;

namespace UnioTerminal
{
    public sealed class Terminal : IDisposable
    {
        public const string SemiIntegratedAppId = "DE949E83-5EA6-43C2-8B0C-039DD00B57F7";
        public const string TablePayAppId = "47BD6E6A-484C-46EC-A7FF-075FA90D9FD8";

        class Payment
        {
            public string Id, OrderId, Kind, AuthCode, Brand, CardNo;
            public long Amount, Tip;
            public bool Voided;
        }

        readonly TcpListener _listener;
        readonly string _processorHost;
        readonly int _processorPort;
        readonly bool _tls;
        readonly X509Certificate2 _certificate;
        readonly Dictionary<string, Payment> _journal = new Dictionary<string, Payment>();
        readonly Random _random = new Random();
        int _sequence, _running;

        /// <summary>Messages the processor sent to the terminal's port (notices, pay-at-table messages).</summary>
        public readonly List<XElement> Notices = new List<XElement>();
        public string IpAddress { get; private set; }
        public int Port { get; private set; }

        public Terminal(int port, string processorHost, int processorPort, bool tls, string ipAddress = "127.0.0.1")
        {
            _processorHost = processorHost;
            _processorPort = processorPort;
            _tls = tls;
            IpAddress = ipAddress;
            using (var pfx = typeof(Terminal).Assembly.GetManifestResourceStream("UnioTerminal.terminal.pfx"))
            {
                var data = new byte[pfx.Length];
                pfx.Read(data, 0, data.Length);
                _certificate = new X509Certificate2(data, "UnioInternal-2026");
            }
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            new Thread(Listen) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Stop();
        }

        void Listen()
        {
            while (true)
            {
                TcpClient client;
                try { client = _listener.AcceptTcpClient(); }
                catch { return; }
                new Thread(() => Receive(client)) { IsBackground = true }.Start();
            }
        }

        void Receive(TcpClient client)
        {
            XElement message;
            try
            {
                using (client)
                {
                    Stream stream = client.GetStream();
                    var first = new byte[1];
                    client.Client.Receive(first, SocketFlags.Peek);
                    if (first[0] == 0x16)
                    {
                        var ssl = new SslStream(stream, false);
                        ssl.AuthenticateAsServer(_certificate, false, SslProtocols.Tls12, false);
                        stream = ssl;
                    }
                    // The service's UNIO add-in (Print) writes one unframed <UNIO> document.
                    message = first[0] == (byte)'<' ? ReadUnframed(stream) : ReadFrame(stream);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("unio-terminal: bad message: " + ex.Message);
                return;
            }

            if (message == null) return;
            lock (Notices) Notices.Add(message);
            Console.WriteLine("unio-terminal: received " + message);
            if ((int?)message.Element("ACTION") == 3)
                FetchAndRunPendingRequest();
        }

        static XElement ReadFrame(Stream stream)
        {
            byte[] header = ReadExactly(stream, 6);
            if (header == null) return null;
            int length = int.Parse(Encoding.ASCII.GetString(header));
            byte[] body = ReadExactly(stream, length);
            return body == null ? null : XElement.Parse(Encoding.UTF8.GetString(body));
        }

        static XElement ReadUnframed(Stream stream)
        {
            var text = new StringBuilder();
            var buffer = new byte[4096];
            int n;
            while (text.ToString().IndexOf("</UNIO>", StringComparison.Ordinal) < 0 && (n = stream.Read(buffer, 0, buffer.Length)) > 0)
                text.Append(Encoding.UTF8.GetString(buffer, 0, n));
            return XElement.Parse(text.ToString());
        }

        static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            int read = 0;
            while (read < count)
            {
                int n = stream.Read(buffer, read, count - read);
                if (n <= 0) return read == 0 ? null : throw new IOException("frame cut after " + read + " of " + count + " bytes");
                read += n;
            }
            return buffer;
        }

        /// <summary>Sends one message to the processor (P plain, P + 10 TLS) and returns its reply.</summary>
        public XElement Send(XElement message)
        {
            if (message.Element("TERMINALIP") == null) message.Add(new XElement("TERMINALIP", IpAddress));
            if (message.Element("TERMINALPORT") == null) message.Add(new XElement("TERMINALPORT", Port));
            byte[] body = Encoding.UTF8.GetBytes(message.ToString(SaveOptions.DisableFormatting));
            byte[] frame = Encoding.ASCII.GetBytes(body.Length.ToString().PadLeft(6, '0')).Concat(body).ToArray();
            using (var client = new TcpClient(_processorHost, _tls ? _processorPort + 10 : _processorPort))
            {
                client.ReceiveTimeout = 60000;
                Stream stream = client.GetStream();
                if (_tls)
                {
                    var ssl = new SslStream(stream, false, (s, c, ch, e) => true);
                    ssl.AuthenticateAsClient("processor", null, SslProtocols.Tls12, false);
                    stream = ssl;
                }
                stream.Write(frame, 0, frame.Length);
                stream.Flush();
                return ReadFrame(stream);
            }
        }

        void FetchAndRunPendingRequest()
        {
            XElement request = Send(new XElement("UNIO", new XElement("ACTION", 4), new XElement("RESULTTYPE", 0)));
            if (request == null || (int?)request.Element("ACTION") != 200) return;
            var extras = request.Descendants("EXTRA").ToDictionary(e => (string)e.Element("NAME"), e => (string)e.Element("VALUE"));
            var result = new XElement("UNIO", new XElement("APPID", SemiIntegratedAppId), new XElement("ACTION", 201));
            var form = new XElement("FORMRESULTS");
            int resultType;
            if (Interlocked.Exchange(ref _running, 1) == 1)
            {
                resultType = 2;
            }
            else
            {
                try { resultType = Execute(extras, form); }
                finally { Interlocked.Exchange(ref _running, 0); }
            }
            result.Add(new XElement("RESULTTYPE", resultType), form);
            Send(result);
        }

        static string Get(Dictionary<string, string> extras, string name)
        {
            string value;
            return extras.TryGetValue(name, out value) ? value ?? string.Empty : string.Empty;
        }

        /// <summary>Runs one payment-app request; fills the form results and returns the result type (0 OK, 1 CANCEL, 3 ERROR).</summary>
        int Execute(Dictionary<string, string> extras, XElement form)
        {
            string type = Get(extras, "TransType");
            lock (_journal)
            {
                switch (type)
                {
                    case "SALE":
                    case "AUTH":
                    case "REFUND":
                        {
                            long amount;
                            if (!long.TryParse(Get(extras, "Amount"), out amount) || amount <= 0) return Fail(form, "Invalid amount");
                            if (amount % 100 == 52) return 1;
                            if (amount % 100 == 51) return Fail(form, "DECLINED");
                            return Approve(form, NewPayment(type, amount, 0));
                        }
                    case "TIPADJUST":
                        {
                            Payment p;
                            long tip;
                            if (!_journal.TryGetValue(Get(extras, "PaymentId"), out p)) return Fail(form, "Payment not found");
                            if (p.Kind != "AUTH" || p.Voided) return Fail(form, "Payment can not take a tip");
                            if (!long.TryParse(Get(extras, "TipAmount"), out tip) || tip < 0) return Fail(form, "Invalid tip amount");
                            p.Tip = tip;
                            return Approve(form, p);
                        }
                    case "VOID":
                        {
                            Payment p;
                            if (!_journal.TryGetValue(Get(extras, "PaymentId"), out p) || p.OrderId != Get(extras, "OrderId")) return Fail(form, "Payment not found");
                            if (p.Voided) return Fail(form, "Payment already voided");
                            p.Voided = true;
                            return Approve(form, p);
                        }
                    default:
                        return Fail(form, "Unsupported transaction type " + type);
                }
            }
        }

        /// <summary>What the server and the guest enter at the terminal during one pay-at-table visit.</summary>
        public class Visit
        {
            public string Language = "en", Server, Table, Check, Method = "CASH", AmountToPay = string.Empty, GiftCard = "6000000000000001";
            /// <summary>Payments to make; at the next payment-method screen after them the guest presses Cancel.</summary>
            public int Payments = 1;
            internal int PaymentsMade, InputsAnswered;
        }

        /// <summary>Plays one pay-at-table visit and returns every screen the processor sent (rules at the top).</summary>
        public List<XElement> PayAtTable(Visit visit)
        {
            var screens = new List<XElement>();
            XElement next = visit.Language == "en"
                ? new XElement("UNIO", new XElement("ACTION", 2))
                : new XElement("UNIO", new XElement("ACTION", 5), new XElement("OPTIONSELECTION", "LANG_" + visit.Language.ToUpper()));
            for (int step = 0; step < 20 && next != null; step++)
            {
                next.AddFirst(new XElement("APPID", TablePayAppId));
                XElement screen = Send(next);
                if (screen == null) break;
                screens.Add(screen);
                next = Answer(screen, visit);
            }
            return screens;
        }

        /// <summary>An attribute of a screen's layout (the markup inside its LAYOUT element), first occurrence.</summary>
        public static string LayoutAttribute(XElement screen, string name)
        {
            Match m = Regex.Match((string)screen.Element("LAYOUT") ?? string.Empty, "\\b" + name + "=\"([^\"]*)\"");
            return m.Success ? m.Groups[1].Value : string.Empty;
        }

        XElement Answer(XElement screen, Visit visit)
        {
            int action = (int?)screen.Element("ACTION") ?? 0;
            string layout = (string)screen.Element("LAYOUT") ?? string.Empty;
            string tag = LayoutAttribute(screen, "tag");
            var form = new XElement("FORMRESULTS");
            var reply = new XElement("UNIO", new XElement("RESULTTYPE", 0), form);
            if (action == 999) return null;
            // The server/table/check screen is answered once; shown again (a wrong entry), it is cancelled, as are the
            // payment screens once the visit's payments are made.
            if ((tag == "SERVERTABLECHECK" && visit.InputsAnswered++ > 0) || (new[] { "PAYMENTMETHOD", "CASH", "GIFT" }.Contains(tag) && visit.PaymentsMade >= visit.Payments))
            {
                reply.Element("RESULTTYPE").Value = "1";
                reply.AddFirst(new XElement("ACTION", tag == "PAYMENTMETHOD" ? 11 : 21));
                return reply;
            }
            if (action == 200)
            {
                var extras = screen.Descendants("EXTRA").ToDictionary(e => (string)e.Element("NAME"), e => (string)e.Element("VALUE"));
                var result = new XElement("FORMRESULTS");
                int type;
                lock (_journal) type = Execute(extras, result);
                visit.PaymentsMade++;
                string code = type == 0 ? "0" : type == 1 ? "12" : "-1";
                var resp = new XElement("RespInfo", new XElement("ResponseCode", code),
                    new XElement("Verbiage", type == 0 ? "APPROVED" : (string)result.Element("FAILREASON") ?? "CANCELLED"),
                    new XElement("HostRespText", type == 0 ? "APPROVED" : (string)result.Element("FAILREASON") ?? "CANCELLED"));
                if (type == 0)
                    resp.Add(new XElement("ProcessAmt", (string)result.Element("PROCESSAMT")), new XElement("ProviderTransID", (string)result.Element("PROVIDERTRANSID")),
                        new XElement("CardCode", (string)result.Element("CARDCODE")), new XElement("CardNo", (string)result.Element("CARDNO")),
                        new XElement("InvoiceNo", (string)result.Element("INVOICENO")), new XElement("CardEntryMode", (string)result.Element("CARDENTRYMETHOD")),
                        new XElement("TipAmt", (string)result.Element("TIPAMT")), new XElement("Trace", (string)result.Element("TRACE")));
                form.Add(new XElement("transactionresult", resp.ToString(SaveOptions.DisableFormatting)));
                reply.AddFirst(new XElement("ACTION", 201));
                return reply;
            }

            switch (tag)
            {
                case "SERVERTABLECHECK":
                    foreach (Match input in Regex.Matches(layout, "<input id=\"([^\"]*)\""))
                    {
                        string id = input.Groups[1].Value;
                        form.Add(new XElement(id, id == "SERVERNUMBER" ? visit.Server : id == "TABLENUMBER" ? visit.Table : visit.Check));
                    }
                    reply.AddFirst(new XElement("ACTION", 21));
                    return reply;
                case "TABLELIST":
                case "CHECKLIST":
                    {
                        string wanted = tag == "TABLELIST" ? visit.Table : visit.Check;
                        var items = Regex.Matches(layout, "<item id=\"([^\"]*)\"").Cast<Match>().Select(i => i.Groups[1].Value).ToList();
                        form.Add(new XElement(tag == "TABLELIST" ? "TABLENUMBER" : "CHECKNUMBER", string.IsNullOrEmpty(wanted) ? items.FirstOrDefault() : wanted));
                        reply.AddFirst(new XElement("ACTION", 11));
                        return reply;
                    }
                case "PAYMENTMETHOD":
                    form.Add(new XElement("PAYMENTMETHOD", "PAYMENTMETHOD_" + visit.Method), new XElement("AMOUNTTOPAY", visit.AmountToPay));
                    reply.AddFirst(new XElement("ACTION", 11));
                    return reply;
                case "GIFT":
                    visit.PaymentsMade++;
                    form.Add(new XElement("CARDNUMBER", visit.GiftCard));
                    reply.AddFirst(new XElement("ACTION", 21));
                    return reply;
                case "CASH":
                    visit.PaymentsMade++;
                    form.Add(new XElement("AMOUNTPAID", LayoutAttribute(screen, "amount")), new XElement("PRINTCUSTOMERRECEIPT", "false"));
                    reply.AddFirst(new XElement("ACTION", 21));
                    return reply;
                default:
                    return null;
            }
        }

        Payment NewPayment(string kind, long amount, long tip)
        {
            string[] brands = { "VISA", "M/C", "AMEX", "DEBIT" };
            string[] bins = { "476173", "545454", "371449", "452391" };
            int brand = (int)((amount / 100) % 4);
            var p = new Payment
            {
                Id = NewId(12), OrderId = NewId(12), Kind = kind, AuthCode = NewId(6), Amount = amount, Tip = tip,
                Brand = brands[brand], CardNo = bins[brand] + "******" + (amount % 10000).ToString("0000")
            };
            _journal[p.Id] = p;
            return p;
        }

        string NewId(int length)
        {
            const string chars = "ABCDEFGHJKMNPQRSTVWXYZ0123456789";
            lock (_random) return new string(Enumerable.Range(0, length).Select(_ => chars[_random.Next(chars.Length)]).ToArray());
        }

        static int Fail(XElement form, string reason)
        {
            form.Add(new XElement("FAILREASON", reason));
            return 3;
        }

        int Approve(XElement form, Payment p)
        {
            form.Add(new XElement("PROCESSAMT", p.Amount + p.Tip), new XElement("TIPAMT", p.Tip), new XElement("PROVIDERTRANSID", p.AuthCode),
                new XElement("CARDNO", p.CardNo), new XElement("CARDCODE", p.Brand), new XElement("CARDENTRYMETHOD", p.Amount <= 10000 ? "C" : "I"),
                new XElement("INVOICENO", p.OrderId), new XElement("TRANSACTIONREFERENCENUMBER", p.Id), new XElement("TRACE", p.Id),
                new XElement("SEQUENCENUMBER", Interlocked.Increment(ref _sequence).ToString("000000")), new XElement("CUSTNAME", "STAND-IN/CARDHOLDER"),
                new XElement("CVMRESULT", p.Amount <= 10000 ? "0" : "1"), new XElement("VERBIAGE", p.Voided ? "VOIDED" : "APPROVED"));
            return 0;
        }
    }
}
