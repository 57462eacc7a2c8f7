// Stand-in for the networked card terminal with the XML session interface that processor 043
// PntMX915 drives. It is not the device: it is a small terminal of its own that computes every
// reply from the request and from its own journal.
//
// Start: mono out/stubs/mxterminal/mxterminal.exe [port] [label[=base64key]]...   (default port 47043,
//   on 127.0.0.1). Each label is a registered MAC label; without a key one is generated and printed.
//   Those two values go into tblTerminalKey (key_1 = label, key_2 = key; count_inc 3, since each job
//   uses three counters).
// Wire: raw TCP, ASCII, no framing: each <TRANSACTION>..</TRANSACTION> is answered with one
//   <RESPONSE>..</RESPONSE> in one write. Every message carries MAC_LABEL, COUNTER and
//   MAC = base64(HMAC-SHA256(key, utf8(COUNTER))).
// Rules of this terminal (refusals: TERMINATION_STATUS FAILURE with RESULT_CODE and RESPONSE_TEXT):
//   57 UNKNOWN MAC LABEL; 59 MAC VERIFICATION FAILED; 58 COUNTER ALREADY USED (a counter must be
//   above the last one accepted for its label); 56 NO SESSION (a command before SESSION START on
//   the connection); 20 TRANSACTION NOT FOUND; 21 NO TRANSACTIONS TO SETTLE; 23 CANCELLED BY CUSTOMER.
//   SESSION START/FINISH answer RESULT_CODE -1.
//   PAYMENT CAPTURE and CREDIT approve TRANS_AMOUNT with RESULT_CODE 4, a new AUTH_CODE and CTROUTD
//   (journal key), TRACE_CODE and REF_NUMBER; the card is DEBIT ****0119 (contactless, PIN) when the
//   amount's cents end in 2 or the CREDIT asks PAYMENT_TYPE DEBIT, else VISA ****1111 (chip, signature).
//   Decline: cents ending in 51 -> RESULT_CODE 6 DECLINED (no AUTH_CODE). Cancel: cents ending in 55 -> 23.
//   Slow card: cents ending in 98 -> the reply is held 3 s.
//   PAYMENT VOID looks CTROUTD up; unknown or already voided -> 20.
//   REPORT LAST_TRAN describes the last payment command (STATUS_CODE 4 approved, 6 declined); none -> 20.
//   BATCH SETTLE totals the approved, unvoided entries since the last settle and opens a new batch.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using StandIns;
using System.Xml.Linq;

namespace MxTerminal
{
    public class Terminal
    {
        class Txn
        {
            public string Command, Ctroutd, Auth, Media, Pan, Status, Invoice, Reference;
            public decimal Amount;
            public DateTime Time;
            public bool Voided;
        }

        readonly object _sync = new object();
        readonly Dictionary<string, byte[]> _keys = new Dictionary<string, byte[]>();
        readonly Dictionary<string, int> _counters = new Dictionary<string, int>();
        readonly Dictionary<string, Txn> _journal = new Dictionary<string, Txn>();
        readonly Random _random = new Random();
        TcpListener _listener;
        Txn _last;
        int _ctroutd = 1000, _batch = 1;

        public int SlowMilliseconds = 3000;

        static void Main(string[] args)
        {
            var terminal = new Terminal();
            int port = args.Length > 0 ? int.Parse(args[0]) : 47043;
            foreach (string pairing in args.Skip(1))
            {
                string[] parts = pairing.Split(new[] { '=' }, 2);
                Console.WriteLine("MAC label " + parts[0] + " key " + terminal.Register(parts[0], parts.Length > 1 ? parts[1] : null));
            }
            terminal.Start(port);
            Console.WriteLine("mxterminal listening on 127.0.0.1:" + port);
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>Pairs a MAC label with a key (base64; a new random one when null) and returns the key.</summary>
        public string Register(string label, string base64Key = null)
        {
            byte[] key = base64Key == null ? new byte[32] : Convert.FromBase64String(base64Key);
            if (base64Key == null)
                using (var rng = RandomNumberGenerator.Create())
                    rng.GetBytes(key);
            lock (_sync)
            {
                _keys[label] = key;
                _counters.Remove(label);
            }
            return Convert.ToBase64String(key);
        }

        public void Start(int port)
        {
            _listener = TcpServer.Listen(port, Serve);
        }

        public void Stop()
        {
            _listener.Stop();
        }

        void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    NetworkStream stream = client.GetStream();
                    stream.ReadTimeout = 30000;
                    string session = null;
                    var text = new StringBuilder();
                    var buffer = new byte[4096];
                    while (true)
                    {
                        int end = text.ToString().IndexOf("</TRANSACTION>", StringComparison.Ordinal);
                        if (end < 0)
                        {
                            int n = stream.Read(buffer, 0, buffer.Length);
                            if (n <= 0)
                                return;
                            text.Append(Encoding.ASCII.GetString(buffer, 0, n));
                            continue;
                        }
                        end += "</TRANSACTION>".Length;
                        string message = text.ToString(0, end);
                        text.Remove(0, end);
                        Console.WriteLine("<- " + message);
                        int delay = 0;
                        string reply = Handle(XElement.Parse(message), ref session, ref delay);
                        Console.WriteLine("-> " + reply);
                        Thread.Sleep(delay);
                        byte[] data = Encoding.ASCII.GetBytes(reply);
                        stream.Write(data, 0, data.Length);
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine("!! " + ex.Message);
                }
            }
        }

        static string Response(string status, string code, string text, params object[] fields)
        {
            var response = new XElement("RESPONSE",
                new XElement("TERMINATION_STATUS", status),
                new XElement("RESULT_CODE", code),
                new XElement("RESPONSE_TEXT", text),
                fields);
            return response.ToString(SaveOptions.DisableFormatting);
        }

        static string Refuse(string code, string text)
        {
            return Response("FAILURE", code, text);
        }

        string Handle(XElement request, ref string session, ref int delay)
        {
            string function = (string)request.Element("FUNCTION_TYPE") ?? "", command = (string)request.Element("COMMAND") ?? "";
            string label = (string)request.Element("MAC_LABEL") ?? "", counterText = (string)request.Element("COUNTER") ?? "";
            lock (_sync)
            {
                byte[] key;
                if (!_keys.TryGetValue(label, out key))
                    return Refuse("57", "UNKNOWN MAC LABEL");
                string mac;
                using (var hmac = new HMACSHA256(key))
                    mac = Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(counterText)));
                int counter, last;
                if ((string)request.Element("MAC") != mac || !int.TryParse(counterText, out counter))
                    return Refuse("59", "MAC VERIFICATION FAILED");
                if (_counters.TryGetValue(label, out last) && counter <= last)
                    return Refuse("58", "COUNTER ALREADY USED");
                _counters[label] = counter;

                if (function == "SESSION")
                {
                    session = command == "START" ? (string)request.Element("INVOICE") ?? "" : null;
                    return Response("SUCCESS", "-1", command == "START" ? "SESSION STARTED" : "SESSION FINISHED",
                        new XElement("COUNTER", counter), new XElement("INVOICE", (string)request.Element("INVOICE")));
                }
                if (session == null)
                    return Refuse("56", "NO SESSION");
                switch (function + "/" + command)
                {
                    case "PAYMENT/CAPTURE":
                    case "PAYMENT/CREDIT":
                        return Payment(request, command, session, ref delay);
                    case "PAYMENT/VOID":
                        Txn original;
                        if (!_journal.TryGetValue((string)request.Element("CTROUTD") ?? "", out original) || original.Voided || original.Status != "4")
                            return Refuse("20", "TRANSACTION NOT FOUND");
                        original.Voided = true;
                        var voided = new Txn { Command = "VOID", Ctroutd = (++_ctroutd).ToString(), Auth = original.Auth, Media = original.Media, Pan = original.Pan, Amount = original.Amount, Status = "4", Invoice = session, Time = DateTime.Now };
                        _last = voided;
                        return Approved(voided);
                    case "REPORT/LAST_TRAN":
                        if (_last == null)
                            return Refuse("20", "TRANSACTION NOT FOUND");
                        return Response("SUCCESS", "-1", "LAST TRANSACTION",
                            new XElement("STATUS_CODE", _last.Status),
                            new XElement("COMMAND", _last.Command),
                            new XElement("TRANS_AMOUNT", Money(_last.Amount)),
                            new XElement("TRANS_DATE", _last.Time.ToString("yyyy.MM.dd")),
                            new XElement("TRANS_TIME", _last.Time.ToString("HH:mm:ss")),
                            new XElement("CTROUTD", _last.Ctroutd),
                            new XElement("INVOICE", _last.Invoice),
                            new XElement("AUTH_CODE", _last.Auth),
                            new XElement("REFERENCE", _last.Reference),
                            new XElement("PAYMENT_TYPE", _last.Media == "DEBIT" ? "DEBIT" : "CREDIT"),
                            new XElement("PAYMENT_MEDIA", _last.Media),
                            new XElement("ACCT_NUM", _last.Pan));
                    case "BATCH/SETTLE":
                        var open = _journal.Values.Where(t => t.Status == "4" && !t.Voided).ToList();
                        if (open.Count == 0)
                            return Refuse("21", "NO TRANSACTIONS TO SETTLE");
                        decimal net = open.Sum(t => t.Command == "SALE" ? t.Amount : -t.Amount);
                        _journal.Clear();
                        return Response("SUCCESS", "-1", "BATCH " + _batch++ + " SETTLED: " + open.Count + " TRANSACTIONS",
                            new XElement("APPROVED_AMOUNT", Money(net)));
                    default:
                        return Refuse("30", "UNSUPPORTED COMMAND " + function + " " + command);
                }
            }
        }

        string Payment(XElement request, string command, string invoice, ref int delay)
        {
            decimal amount;
            if (!decimal.TryParse((string)request.Element("TRANS_AMOUNT"), NumberStyles.Number, CultureInfo.InvariantCulture, out amount))
                return Refuse("30", "INVALID TRANS_AMOUNT");
            int cents = (int)(amount * 100) % 100;
            if (cents == 98)
                delay = SlowMilliseconds;
            if (cents == 55)
                return Refuse("23", "CANCELLED BY CUSTOMER");
            bool debit = cents % 10 == 2 || (string)request.Element("PAYMENT_TYPE") == "DEBIT";
            var txn = new Txn
            {
                Command = command == "CAPTURE" ? "SALE" : "REFUND",
                Ctroutd = (++_ctroutd).ToString(),
                Media = debit ? "DEBIT" : "VISA",
                Pan = debit ? "************0119" : "************1111",
                Amount = amount,
                Invoice = invoice,
                Time = DateTime.Now,
                Status = cents == 51 ? "6" : "4",
                Reference = _random.Next(100000, 1000000) + _ctroutd.ToString(),
            };
            _last = txn;
            if (txn.Status == "6")
                return Response("SUCCESS", "6", "DECLINED", new XElement("CTROUTD", txn.Ctroutd), new XElement("ACCT_NUM", txn.Pan),
                    new XElement("PAYMENT_TYPE", debit ? "DEBIT" : "CREDIT"), new XElement("PAYMENT_MEDIA", txn.Media));
            txn.Auth = _random.Next(100000, 1000000).ToString();
            _journal[txn.Ctroutd] = txn;
            return Approved(txn);
        }

        static string Money(decimal amount)
        {
            return amount.ToString("0.00", CultureInfo.InvariantCulture);
        }

        static string Approved(Txn txn)
        {
            bool debit = txn.Media == "DEBIT";
            return Response("SUCCESS", "4", "APPROVAL",
                new XElement("AUTH_CODE", txn.Auth),
                new XElement("CTROUTD", txn.Ctroutd),
                new XElement("ACCT_NUM", txn.Pan),
                new XElement("APPROVED_AMOUNT", Money(txn.Amount)),
                new XElement("PAYMENT_TYPE", debit ? "DEBIT" : "CREDIT"),
                new XElement("PAYMENT_MEDIA", txn.Media),
                new XElement("CARD_ENTRY_MODE", debit ? "Contactless" : "Chip Read"),
                new XElement("EMV_CVM", debit ? "PIN" : "SIGNATURE"),
                new XElement("TRACE_CODE", txn.Ctroutd.PadLeft(6, '0')),
                new XElement("REF_NUMBER", txn.Reference),
                new XElement("RECEIPT",
                    new XElement("TEXTLINE", txn.Command + "  " + txn.Media),
                    new XElement("TEXTLINE", "ACCT " + txn.Pan.Substring(txn.Pan.Length - 8)),
                    new XElement("TEXTLINE", "AMOUNT " + Money(txn.Amount)),
                    new XElement("TEXTLINE", "AUTH " + txn.Auth),
                    new XElement("TEXTLINE", "APPROVED")));
        }
    }
}
