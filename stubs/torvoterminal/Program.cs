// Stand-in for the networked card terminal with the "key^value^" ECR interface that processor
// 013 TorvoTor drives. It is not the device: it is a small terminal of its own that computes every
// reply from the request and from its own journal.
//
// Start: mono out/stubs/torvoterminal/torvoterminal.exe [port]   (default 47013, on 127.0.0.1)
// Wire: one exchange per connection. The POS sends 5 zero-padded digits of body length, then
//   key^value^ pairs; the terminal answers the same way in one write; the POS sends ACK (0x06) and closes.
// Rules of this terminal:
//   sale/refund approve baseamount (+ tipamount) with a new 6-digit approvalcode; totalamount = base + tip;
//     the card read is DEBIT ****0119 when the base amount's cents end in 2, else CREDIT/VISA ****1111;
//     each is kept in the journal under its invoicenumber.
//   Decline: cents ending in 51 -> responsecode 51. Cancel: cents ending in 55 -> 555 (cancelled on the
//     PIN pad). Partial: cents ending in 10 -> responsecode 10, half the base amount approved.
//     Slow card: cents ending in 98 -> the reply is held 3 s. A base amount that is not a whole
//     number of cents -> 30 (format error).
//   void: the invoicenumber is looked up in the journal; unknown or already voided -> 25 (unable to locate).
//   ping: 00 with terminalid, merchantid, terminalserialnumber; with terminallog=1 also terminallog, one
//     line per request seen: yyMMddHHmmss, checkpoint, info.
//   settlement: settlementreport of the approved, unvoided entries since the last settlement, then a
//     new batch; summary: the same report (summaryreport) without closing the batch.
//   Any other transactiontype -> 12 (invalid transaction).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using StandIns;

namespace TorvoTerminal
{
    public class Terminal
    {
        class Txn
        {
            public string Type, Invoice, Card, Auth;
            public int Total, Tip;
            public bool Voided;
        }

        public const string TerminalId = "TV047013", SerialNumber = "SN-47013-0001";
        readonly object _sync = new object();
        readonly Dictionary<string, Txn> _journal = new Dictionary<string, Txn>();
        readonly List<Txn> _batch = new List<Txn>();
        readonly List<string> _log = new List<string>();
        readonly Random _random = new Random();
        TcpListener _listener;
        int _batchNo = 1;

        public int SlowMilliseconds = 3000;

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 47013;
            new Terminal().Start(port);
            Console.WriteLine("torvoterminal listening on 127.0.0.1:" + port);
            Thread.Sleep(Timeout.Infinite);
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
                    stream.ReadTimeout = 10000;
                    string body = Read(stream, int.Parse(Read(stream, 5)));
                    Console.WriteLine("<- " + body);
                    var request = new Dictionary<string, string>();
                    string[] parts = body.Split('^');
                    for (int i = 0; i + 1 < parts.Length; i += 2)
                        request[parts[i]] = parts[i + 1];
                    int delay = 0;
                    var reply = Handle(request, ref delay);
                    string text = string.Concat(reply.Select(x => x.Key + "^" + x.Value + "^"));
                    text = text.Length.ToString().PadLeft(5, '0') + text;
                    Console.WriteLine("-> " + text);
                    Thread.Sleep(delay);
                    byte[] data = Encoding.ASCII.GetBytes(text);
                    stream.Write(data, 0, data.Length);
                    stream.ReadTimeout = 2000;
                    stream.ReadByte(); // the POS's ACK
                }
                catch (Exception ex)
                {
                    Console.WriteLine("!! " + ex.Message);
                }
            }
        }

        static string Read(NetworkStream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) <= 0)
                    throw new InvalidOperationException("connection closed");
            return Encoding.ASCII.GetString(buffer);
        }

        static string Get(Dictionary<string, string> request, string key)
        {
            string value;
            return request.TryGetValue(key, out value) ? value : "";
        }

        Dictionary<string, string> Handle(Dictionary<string, string> request, ref int delay)
        {
            lock (_sync)
            {
                string type = Get(request, "transactiontype");
                string mid = Get(request, "merchantid");
                if (mid == "")
                    mid = "000000471300";
                _log.Add(DateTime.Now.ToString("yyMMddHHmmss") + " 1 " + type + " request from POS");
                var reply = new Dictionary<string, string>();
                switch (type)
                {
                    case "sale":
                    case "refund":
                        Payment(request, type, mid, reply, ref delay);
                        break;
                    case "void":
                        Txn txn;
                        if (!_journal.TryGetValue(Get(request, "invoicenumber"), out txn) || txn.Voided)
                        {
                            reply["responsecode"] = "25";
                            break;
                        }
                        txn.Voided = true;
                        reply["responsecode"] = "00";
                        reply["approvalcode"] = txn.Auth;
                        reply["totalamount"] = txn.Total.ToString();
                        reply["customerreceipt"] = Receipt("VOID", txn, mid, "CUSTOMER COPY");
                        break;
                    case "ping":
                        reply["responsecode"] = "00";
                        if (Get(request, "terminallog") == "1")
                            reply["terminallog"] = string.Join("\n", _log);
                        break;
                    case "settlement":
                    case "summary":
                        var open = _batch.Where(t => !t.Voided).ToList();
                        var report = new StringBuilder();
                        report.Append((type == "settlement" ? "SETTLEMENT" : "SUMMARY") + " REPORT\nMID: " + mid.PadRight(20) + "\nTID: " + TerminalId.PadRight(20) + "\nBATCH " + _batchNo + "\n");
                        foreach (string kind in new[] { "sale", "refund" })
                        {
                            var items = open.Where(t => t.Type == kind).ToList();
                            report.AppendFormat("{0,-8}{1,4}  {2,10}\n", kind.ToUpper(), items.Count, Money(items.Sum(t => t.Total)));
                        }
                        report.AppendFormat("{0,-8}{1,4}  {2,10}\n", "NET", open.Count,
                            Money(open.Sum(t => t.Type == "sale" ? t.Total : -t.Total)));
                        reply["responsecode"] = "00";
                        reply[type + "report"] = report.ToString();
                        if (type == "settlement")
                        {
                            _batch.Clear();
                            _batchNo++;
                        }
                        break;
                    default:
                        reply["responsecode"] = "12";
                        break;
                }
                reply["terminalid"] = TerminalId;
                reply["merchantid"] = mid;
                reply["terminalserialnumber"] = SerialNumber;
                _log.Add(DateTime.Now.ToString("yyMMddHHmmss") + " 4 response " + reply["responsecode"] + " sent to POS");
                return reply;
            }
        }

        void Payment(Dictionary<string, string> request, string type, string mid, Dictionary<string, string> reply, ref int delay)
        {
            int amount, tip;
            if (!int.TryParse(Get(request, "baseamount"), out amount) || amount < 0)
            {
                reply["responsecode"] = "30";
                return;
            }
            int.TryParse(Get(request, "tipamount"), out tip);
            int cents = amount % 100;
            if (cents == 98)
                delay = SlowMilliseconds;
            if (cents == 51 || cents == 55)
            {
                reply["responsecode"] = cents == 51 ? "51" : "555";
                return;
            }
            var txn = new Txn
            {
                Type = type,
                Invoice = Get(request, "invoicenumber"),
                Card = amount % 10 == 2 ? "DEBIT" : "CREDIT/VISA",
                Auth = _random.Next(100000, 1000000).ToString(),
                Tip = tip,
            };
            txn.Total = (cents == 10 ? amount / 2 : amount) + tip;
            _journal[txn.Invoice] = txn;
            _batch.Add(txn);
            DateTime now = DateTime.Now;
            reply["responsecode"] = cents == 10 ? "10" : "00";
            reply["approvalcode"] = txn.Auth;
            reply["cardaccount"] = txn.Card == "DEBIT" ? "************0119" : "************1111";
            reply["totalamount"] = txn.Total.ToString();
            reply["transactiondate"] = now.ToString("MMddyy");
            reply["transactiontime"] = now.ToString("HHmmss");
            reply["customerreceipt"] = Receipt(type.ToUpper(), txn, mid, "CUSTOMER COPY");
            reply["merchantreceipt"] = Receipt(type.ToUpper(), txn, mid, "MERCHANT COPY");
        }

        static string Money(int cents)
        {
            return (cents / 100m).ToString("0.00");
        }

        static string Receipt(string title, Txn txn, string mid, string copy)
        {
            return "    TORVO TERMINAL\nMID: " + mid.PadRight(20) + "\nTID: " + TerminalId.PadRight(20) + "\n"
                + title + "  " + txn.Card + "\nACCT: " + (txn.Card == "DEBIT" ? "****0119" : "****1111")
                + "\nTIP:   " + Money(txn.Tip) + "\nTOTAL: " + Money(txn.Total) + "\nAUTH: " + txn.Auth + "\nAPPROVED\n" + copy + "\n";
        }
    }
}
